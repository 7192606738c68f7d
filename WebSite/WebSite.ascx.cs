/*
 * Backs a web user control through which staff view one website record, create or edit it, switch
 * it active or inactive, delete it, test its preview and production addresses, and clear its file
 * and content caches. The host page calls OpenSite with an id, or with null for a new site. That
 * call fills either a read-only summary row or a blank edit row, and the edit link, save button
 * and other handlers then act on the id kept in SiteID. SiteID, isSiteActive and ControlError live
 * in ViewState, so each postback handler sees what the previous request stored. Saves, activations
 * and deletions clear the application-wide "WebsitesUsers" entry before the control reopens or
 * closes, and all outcomes go to the host through events rather than being shown by the control
 * itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.Linq;
using Microsoft.VisualBasic;
using System.Data;
using System.Data.SqlClient;
using System.Xml.XPath;
using System.IO;

using UtilityLibrary;

using BXMCSDBLayer;
using BXCMSObjectUtility;

/// <summary>
/// Apart from control references and event delegates, the class keeps its state only in ViewState.
/// Every data call goes through SiteUtility or BXMCSDBLayer.PI, with ControlError passed in and
/// read back by ref.
/// </summary>
public class Controls_WebSite : System.Web.UI.UserControl
{
    /// <summary>
    /// Nothing else is set up here. The control references below are still null while the
    /// constructor runs and are assigned later through their properties.
    /// </summary>
    public Controls_WebSite()
    {
        // Page_Load is wired by hand here rather than through automatic event wiring.
        this.Load += new System.EventHandler(this.Page_Load);
    }

    /// <summary>
    /// Each control reference below follows one pattern: a private field that is read and written
    /// only through a property of the same name.
    /// </summary>
    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnkClose")]
    private System.Web.UI.WebControls.LinkButton _lnkClose;
    protected virtual System.Web.UI.WebControls.LinkButton lnkClose
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnkClose;
        }

        // MethodImplOptions.Synchronized makes this setter lock on the control instance, so two
        // assignments cannot interleave their detach and attach steps.
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            // The setter first detaches the handler from the old control and then attaches it to
            // the new one. Reassigning the control therefore never leaves a handler on a stale
            // instance or subscribes it twice.
            System.EventHandler handler = new System.EventHandler(this.lnkClose_Click);
            // A freshly created delegate can still unsubscribe the earlier one, because delegates
            // compare equal when they share a target and a method. A null old control, as on first
            // assignment, is simply skipped.
            if (this._lnkClose != null)
                this._lnkClose.Click -= handler;
            this._lnkClose = value;
            if (this._lnkClose != null)
                this._lnkClose.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnkCloseEdit")]
    private System.Web.UI.WebControls.LinkButton _lnkCloseEdit;
    /// <summary>
    /// This uses the same wiring as lnkClose but points at lnkCloseEdit_Click, which throws away
    /// unsaved edits by reopening the site.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnkCloseEdit
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnkCloseEdit;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnkCloseEdit_Click);
            if (this._lnkCloseEdit != null)
                this._lnkCloseEdit.Click -= handler;
            this._lnkCloseEdit = value;
            if (this._lnkCloseEdit != null)
                this._lnkCloseEdit.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_name")]
    private System.Web.UI.WebControls.TextBox _site_name;
    /// <summary>
    /// No handler is attached to the name box, so its setter only stores the reference.
    /// </summary>
    protected virtual System.Web.UI.WebControls.TextBox site_name
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_name;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._site_name = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_url_prev")]
    private System.Web.UI.WebControls.TextBox _site_url_prev;
    /// <summary>
    /// TextChanged is raised on a postback whose posted text differs from what the box held before.
    /// Its handler then reruns ToggleLinks for the matching test link.
    /// </summary>
    protected virtual System.Web.UI.WebControls.TextBox site_url_prev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_url_prev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.site_url_prev_TextChanged);
            if (this._site_url_prev != null)
                this._site_url_prev.TextChanged -= handler;
            this._site_url_prev = value;
            if (this._site_url_prev != null)
                this._site_url_prev.TextChanged += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_site_url_prev")]
    private System.Web.UI.WebControls.LinkButton _lnk_site_url_prev;
    /// <summary>
    /// This link and the three other test links each pass their own box to doTestURL, so the
    /// address tested is the text in that box at the moment of the click.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnk_site_url_prev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_site_url_prev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_site_url_prev_Click);
            if (this._lnk_site_url_prev != null)
                this._lnk_site_url_prev.Click -= handler;
            this._lnk_site_url_prev = value;
            if (this._lnk_site_url_prev != null)
                this._lnk_site_url_prev.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_svc_prev")]
    private System.Web.UI.WebControls.TextBox _site_svc_prev;
    /// <summary>
    /// A change to the preview service box updates three links at once: its own test link and the
    /// two preview cache links.
    /// </summary>
    protected virtual System.Web.UI.WebControls.TextBox site_svc_prev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_svc_prev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.site_svc_prev_TextChanged);
            if (this._site_svc_prev != null)
                this._site_svc_prev.TextChanged -= handler;
            this._site_svc_prev = value;
            if (this._site_svc_prev != null)
                this._site_svc_prev.TextChanged += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_site_svc_prev")]
    private System.Web.UI.WebControls.LinkButton _lnk_site_svc_prev;
    protected virtual System.Web.UI.WebControls.LinkButton lnk_site_svc_prev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_site_svc_prev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_site_svc_prev_Click);
            if (this._lnk_site_svc_prev != null)
                this._lnk_site_svc_prev.Click -= handler;
            this._lnk_site_svc_prev = value;
            if (this._lnk_site_svc_prev != null)
                this._lnk_site_svc_prev.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_svc_prev_content")]
    private System.Web.UI.WebControls.LinkButton _lnk_svc_prev_content;
    /// <summary>
    /// A click on this preview content-cache link works from the stored preview service and site
    /// addresses, not from the text in the boxes.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnk_svc_prev_content
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_svc_prev_content;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_svc_prev_content_Click);
            if (this._lnk_svc_prev_content != null)
                this._lnk_svc_prev_content.Click -= handler;
            this._lnk_svc_prev_content = value;
            if (this._lnk_svc_prev_content != null)
                this._lnk_svc_prev_content.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_svc_prev_file")]
    private System.Web.UI.WebControls.LinkButton _lnk_svc_prev_file;
    /// <summary>
    /// A click on this link clears the preview file cache through doClearImageStore with false.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnk_svc_prev_file
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_svc_prev_file;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_svc_prev_file_Click);
            if (this._lnk_svc_prev_file != null)
                this._lnk_svc_prev_file.Click -= handler;
            this._lnk_svc_prev_file = value;
            if (this._lnk_svc_prev_file != null)
                this._lnk_svc_prev_file.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_url_prod")]
    private System.Web.UI.WebControls.TextBox _site_url_prod;
    protected virtual System.Web.UI.WebControls.TextBox site_url_prod
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_url_prod;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.site_url_prod_TextChanged);
            if (this._site_url_prod != null)
                this._site_url_prod.TextChanged -= handler;
            this._site_url_prod = value;
            if (this._site_url_prod != null)
                this._site_url_prod.TextChanged += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_site_url_prod")]
    private System.Web.UI.WebControls.LinkButton _lnk_site_url_prod;
    protected virtual System.Web.UI.WebControls.LinkButton lnk_site_url_prod
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_site_url_prod;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_site_url_prod_Click);
            if (this._lnk_site_url_prod != null)
                this._lnk_site_url_prod.Click -= handler;
            this._lnk_site_url_prod = value;
            if (this._lnk_site_url_prod != null)
                this._lnk_site_url_prod.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_svc_prod")]
    private System.Web.UI.WebControls.TextBox _site_svc_prod;
    /// <summary>
    /// This mirrors site_svc_prev for production. It drives the production test link and both
    /// production cache links.
    /// </summary>
    protected virtual System.Web.UI.WebControls.TextBox site_svc_prod
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_svc_prod;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.site_svc_prod_TextChanged);
            if (this._site_svc_prod != null)
                this._site_svc_prod.TextChanged -= handler;
            this._site_svc_prod = value;
            if (this._site_svc_prod != null)
                this._site_svc_prod.TextChanged += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_site_svc_prod")]
    private System.Web.UI.WebControls.LinkButton _lnk_site_svc_prod;
    protected virtual System.Web.UI.WebControls.LinkButton lnk_site_svc_prod
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_site_svc_prod;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_site_svc_prod_Click);
            if (this._lnk_site_svc_prod != null)
                this._lnk_site_svc_prod.Click -= handler;
            this._lnk_site_svc_prod = value;
            if (this._lnk_site_svc_prod != null)
                this._lnk_site_svc_prod.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_svc_prod_content")]
    private System.Web.UI.WebControls.LinkButton _lnk_svc_prod_content;
    protected virtual System.Web.UI.WebControls.LinkButton lnk_svc_prod_content
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_svc_prod_content;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_svc_prod_content_Click);
            if (this._lnk_svc_prod_content != null)
                this._lnk_svc_prod_content.Click -= handler;
            this._lnk_svc_prod_content = value;
            if (this._lnk_svc_prod_content != null)
                this._lnk_svc_prod_content.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnk_svc_prod_file")]
    private System.Web.UI.WebControls.LinkButton _lnk_svc_prod_file;
    protected virtual System.Web.UI.WebControls.LinkButton lnk_svc_prod_file
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnk_svc_prod_file;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnk_svc_prod_file_Click);
            if (this._lnk_svc_prod_file != null)
                this._lnk_svc_prod_file.Click -= handler;
            this._lnk_svc_prod_file = value;
            if (this._lnk_svc_prod_file != null)
                this._lnk_svc_prod_file.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("site_max_file_size")]
    private System.Web.UI.WebControls.TextBox _site_max_file_size;
    /// <summary>
    /// The box holds only text. btUpdate_Click trims it and requires a whole number before anything
    /// is saved.
    /// </summary>
    protected virtual System.Web.UI.WebControls.TextBox site_max_file_size
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._site_max_file_size;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._site_max_file_size = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("btDelete")]
    private System.Web.UI.WebControls.Button _btDelete;
    /// <summary>
    /// OpenSite hides this button. lnkEdit_Click shows it only for an account admin when the site
    /// has no boxes, and Page_Load attaches the client-side confirmation to it.
    /// </summary>
    protected virtual System.Web.UI.WebControls.Button btDelete
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._btDelete;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.btDelete_Click);
            if (this._btDelete != null)
                this._btDelete.Click -= handler;
            this._btDelete = value;
            if (this._btDelete != null)
                this._btDelete.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("btActive")]
    private System.Web.UI.WebControls.Button _btActive;
    /// <summary>
    /// Its caption and CSS class are set in lnkEdit_Click from isSiteActive, so when the edit form
    /// opens the button names the action a click will take.
    /// </summary>
    protected virtual System.Web.UI.WebControls.Button btActive
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._btActive;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.btActive_Click);
            if (this._btActive != null)
                this._btActive.Click -= handler;
            this._btActive = value;
            if (this._btActive != null)
                this._btActive.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("btUpdate")]
    private System.Web.UI.WebControls.Button _btUpdate;
    /// <summary>
    /// The button serves both new and existing sites, because btUpdate_Click passes the current
    /// SiteID, which is null for a new site, to the save call.
    /// </summary>
    protected virtual System.Web.UI.WebControls.Button btUpdate
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._btUpdate;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.btUpdate_Click);
            if (this._btUpdate != null)
                this._btUpdate.Click -= handler;
            this._btUpdate = value;
            if (this._btUpdate != null)
                this._btUpdate.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("trEdit")]
    private System.Web.UI.HtmlControls.HtmlTableRow _trEdit;
    /// <summary>
    /// OpenSite and lnkEdit_Click switch this edit row and trSiteInfo as a pair, so only one of
    /// them is shown at a time.
    /// </summary>
    protected virtual System.Web.UI.HtmlControls.HtmlTableRow trEdit
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._trEdit;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._trEdit = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("ltSiteName")]
    private System.Web.UI.WebControls.Literal _ltSiteName;
    /// <summary>
    /// The summary literals are filled only in OpenSite, where each is cleared first and then set
    /// to its HTML-encoded column value.
    /// </summary>
    protected virtual System.Web.UI.WebControls.Literal ltSiteName
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._ltSiteName;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._ltSiteName = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("ltURLPrev")]
    private System.Web.UI.WebControls.Literal _ltURLPrev;
    protected virtual System.Web.UI.WebControls.Literal ltURLPrev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._ltURLPrev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._ltURLPrev = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("ltSvcPrev")]
    private System.Web.UI.WebControls.Literal _ltSvcPrev;
    protected virtual System.Web.UI.WebControls.Literal ltSvcPrev
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._ltSvcPrev;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._ltSvcPrev = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("ltURLProd")]
    private System.Web.UI.WebControls.Literal _ltURLProd;
    protected virtual System.Web.UI.WebControls.Literal ltURLProd
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._ltURLProd;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._ltURLProd = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("ltSvcProd")]
    private System.Web.UI.WebControls.Literal _ltSvcProd;
    protected virtual System.Web.UI.WebControls.Literal ltSvcProd
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._ltSvcProd;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._ltSvcProd = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("isActive")]
    private System.Web.UI.WebControls.Literal _isActive;
    /// <summary>
    /// This literal shows "Yes" or "No" for the loaded site's active flag. It is separate from the
    /// isSiteActive property, which is set only when the edit form opens.
    /// </summary>
    protected virtual System.Web.UI.WebControls.Literal isActive
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._isActive;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._isActive = value;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnkEdit")]
    private System.Web.UI.WebControls.LinkButton _lnkEdit;
    /// <summary>
    /// The link is visible only when the first site-user row that matches the signed-in account is
    /// flagged isSiteAdmin.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnkEdit
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnkEdit;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnkEdit_Click);
            if (this._lnkEdit != null)
                this._lnkEdit.Click -= handler;
            this._lnkEdit = value;
            if (this._lnkEdit != null)
                this._lnkEdit.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("lnkProceed")]
    private System.Web.UI.WebControls.LinkButton _lnkProceed;
    /// <summary>
    /// OpenSite shows this link only for a site whose active flag converts to true.
    /// </summary>
    protected virtual System.Web.UI.WebControls.LinkButton lnkProceed
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._lnkProceed;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            System.EventHandler handler = new System.EventHandler(this.lnkProceed_Click);
            if (this._lnkProceed != null)
                this._lnkProceed.Click -= handler;
            this._lnkProceed = value;
            if (this._lnkProceed != null)
                this._lnkProceed.Click += handler;
        }
    }

    [field: System.Runtime.CompilerServices.AccessedThroughProperty("trSiteInfo")]
    private System.Web.UI.HtmlControls.HtmlTableRow _trSiteInfo;
    protected virtual System.Web.UI.HtmlControls.HtmlTableRow trSiteInfo
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        get
        {
            return this._trSiteInfo;
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            this._trSiteInfo = value;
        }
    }
    /// <summary>
    /// This gives typed access to the profile and application instance generated for this web
    /// application.
    /// </summary>
    protected new System.Web.Profile.DefaultProfile Profile
    {
        get
        {
            // This is a direct cast, so it throws InvalidCastException when the context's profile
            // is not a DefaultProfile.
            return (System.Web.Profile.DefaultProfile)(this.Context.Profile);
        }
    }
    protected new ASP.global_asax ApplicationInstance
    {
        get
        {
            // This is likewise a direct cast to the application class, and it fails when the
            // running application object is of another type.
            return (ASP.global_asax)(this.Context.ApplicationInstance);
        }
    }

    protected void Page_Load(object sender, System.EventArgs e)
    {
        // This runs only on the first request. Settings applied to controls are kept in view state
        // across postbacks, so repeating them is not needed.
        if (this.Page.IsPostBack == false)
        {
            System.Web.UI.WebControls.TextBox[] txts;

            txts = new System.Web.UI.WebControls.TextBox[] { this.site_name, this.site_url_prev, this.site_url_prod, this.site_svc_prev, this.site_svc_prod, this.site_max_file_size };
            // All six entry boxes that btUpdate_Click reads are passed together, so whatever the
            // helper applies covers every field the save uses.
            UtilityLibrary.WebHelper.DisablePressEvent(txts);

            // The delete postback goes ahead only if the client-side confirmDeletion returns true.
            // Returning false cancels the click.
            this.btDelete.Attributes.Add("onclick", "return confirmDeletion('site');");

            // Only account admins may change a site's name. Other users see the box disabled.
            this.site_name.Enabled = (bool)SiteUtility.isAccountAdmin;
        }
    }

    /// <summary>
    /// The host page subscribes to these events to show messages, reload its site list, close this
    /// control or open the CMS for a site. Raising an event with no subscribers does nothing,
    /// because of the ?. calls.
    /// </summary>
    private LogSuccessEventHandler LogSuccessEvent;

    public delegate void LogSuccessEventHandler(string msg);

    /// <summary>
    /// The add and remove accessors lock on the instance while they combine or remove delegates.
    /// Removing a handler that was never added leaves the list unchanged, and removing the last one
    /// sets the field back to null, which the ?.Invoke calls treat as having no listener.
    /// </summary>
    public event LogSuccessEventHandler LogSuccess
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            LogSuccessEvent = (LogSuccessEventHandler)System.Delegate.Combine(LogSuccessEvent, value);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            LogSuccessEvent = (LogSuccessEventHandler)System.Delegate.Remove(LogSuccessEvent, value);
        }
    }

    /// <summary>
    /// This event is raised for every failure: validation messages, the ControlError text after a
    /// failed data call, and an exception message and stack trace joined by "&lt;br /&gt;".
    /// </summary>
    private LogErrorEventHandler LogErrorEvent;

    public delegate void LogErrorEventHandler(string msg);

    public event LogErrorEventHandler LogError
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            LogErrorEvent = (LogErrorEventHandler)System.Delegate.Combine(LogErrorEvent, value);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            LogErrorEvent = (LogErrorEventHandler)System.Delegate.Remove(LogErrorEvent, value);
        }
    }

    /// <summary>
    /// The close link raises this event, and so does a successful delete. It carries no data, and
    /// the control does not reset SiteID or its other ViewState values before raising it.
    /// </summary>
    private CloseMyselfEventHandler CloseMyselfEvent;

    public delegate void CloseMyselfEventHandler();

    public event CloseMyselfEventHandler CloseMyself
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            CloseMyselfEvent = (CloseMyselfEventHandler)System.Delegate.Combine(CloseMyselfEvent, value);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            CloseMyselfEvent = (CloseMyselfEventHandler)System.Delegate.Remove(CloseMyselfEvent, value);
        }
    }

    /// <summary>
    /// This event is raised after an activation, deletion or save succeeds, in each case after the
    /// "WebsitesUsers" application entry has been cleared. The host is therefore told to reload
    /// only once that entry is gone.
    /// </summary>
    private LogSuccessReloadSitesEventHandler LogSuccessReloadSitesEvent;

    public delegate void LogSuccessReloadSitesEventHandler(string msg);

    public event LogSuccessReloadSitesEventHandler LogSuccessReloadSites
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            LogSuccessReloadSitesEvent = (LogSuccessReloadSitesEventHandler)System.Delegate.Combine(LogSuccessReloadSitesEvent, value);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            LogSuccessReloadSitesEvent = (LogSuccessReloadSitesEventHandler)System.Delegate.Remove(LogSuccessReloadSitesEvent, value);
        }
    }

    /// <summary>
    /// The event carries the open site's id and is raised only from lnkProceed_Click.
    /// </summary>
    private ProceedToCMSEventHandler ProceedToCMSEvent;

    public delegate void ProceedToCMSEventHandler(int site_id);

    public event ProceedToCMSEventHandler ProceedToCMS
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            ProceedToCMSEvent = (ProceedToCMSEventHandler)System.Delegate.Combine(ProceedToCMSEvent, value);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            ProceedToCMSEvent = (ProceedToCMSEventHandler)System.Delegate.Remove(ProceedToCMSEvent, value);
        }
    }

    /// <summary>
    /// Kept in ViewState, so the last error text survives postbacks and is fed back into each data
    /// call.
    /// </summary>
    public string ControlError
    {
        get
        {
            // A missing ViewState entry reads back as null through the string cast.
            return (string)ViewState["ControlError"];
        }
        set
        {
            ViewState["ControlError"] = value;
        }
    }

    /// <summary>
    /// A null SiteID means no saved site is open, for example a new one being entered. It survives
    /// postbacks through ViewState.
    /// </summary>
    public int? SiteID
    {
        get
        {
            // The int? cast turns a missing ViewState entry into null, which is how a newly
            // created control reports that no site is open.
            return (int?)ViewState["SiteID"];
        }
        set
        {
            ViewState["SiteID"] = value;
        }
    }

    /// <summary>
    /// lnkEdit_Click sets this from the loaded row, and btActive_Click reads it. It stays null
    /// until the edit form has been opened at least once.
    /// </summary>
    public bool? isSiteActive
    {
        get
        {
            return (bool?)ViewState["isSiteActive"];
        }
        set
        {
            ViewState["isSiteActive"] = value;
        }
    }

    /// <summary>
    /// Shows the control for a site. A null id leaves a blank edit form for a new site, with
    /// delete, activate and close-edit hidden. A non-null id switches to the read-only summary once
    /// the site is found.
    /// </summary>
    public void OpenSite(int? site_id)
    {
        // Failures inside this method are reported only through LogError and are never rethrown to
        // the host. The controls are left in whatever state they had reached.
        try
        {
            // The id is stored first, before any lookup, so later handlers act on this id even
            // when loading fails.
            SiteID = site_id;
            site_name.Text = "";
            site_url_prev.Text = "";
            site_url_prod.Text = "";
            site_svc_prev.Text = "";
            site_svc_prod.Text = "";
            site_max_file_size.Text = "";

            // The blank edit form is the starting state, and only a loaded site row replaces it
            // with the summary. A failed lookup therefore returns with an empty edit form showing.
            trEdit.Visible = true;
            trSiteInfo.Visible = false;
            btDelete.Visible = false;
            btActive.Visible = false;
            lnkCloseEdit.Visible = false;

            // The text boxes were just emptied, so these calls hide every test and cache link
            // until text is entered.
            ToggleLinks(this.lnk_site_url_prev, this.site_url_prev);
            ToggleLinks(this.lnk_site_svc_prev, this.site_svc_prev);
            ToggleLinks(this.lnk_site_url_prod, this.site_url_prod);
            ToggleLinks(this.lnk_site_svc_prod, this.site_svc_prod);
            ToggleLinks(this.lnk_svc_prev_content, this.site_svc_prev);
            ToggleLinks(this.lnk_svc_prev_file, this.site_svc_prev);
            ToggleLinks(this.lnk_svc_prod_content, this.site_svc_prod);
            ToggleLinks(this.lnk_svc_prod_file, this.site_svc_prod);

            // With a null id the method ends here, leaving the blank form ready for a new site.
            if (SiteID != null)
            {
                string err = ControlError;
                // ControlError is passed in and read back by ref around every data call. This way
                // the last error text survives in ViewState and is what gets logged.
                List<sp_site_selectResult> siteInfo = SiteUtility.GetSiteInfo(Convert.ToInt32(SiteID), ref err);
                ControlError = err;

                // A null list is treated as failure, and the text left in ControlError is logged.
                if (siteInfo == null)
                {
                    this.LogErrorEvent?.Invoke(ControlError);
                    return;
                }

                // The summary replaces the edit form only now that a row is in hand.
                trEdit.Visible = false;
                trSiteInfo.Visible = true;

                ltSiteName.Text = "";
                ltURLPrev.Text = "";
                ltURLProd.Text = "";
                ltSvcPrev.Text = "";
                ltSvcProd.Text = "";
                isActive.Text = "";

                // Both links start hidden on every open and are shown below only when their
                // conditions hold, so nothing carries over from a site opened earlier.
                lnkEdit.Visible = false;
                lnkProceed.Visible = false;

                if (siteInfo != null)
                {
                    // Only the first row is used. A non-null but empty list would throw here, and
                    // the catch below would log it.
                    var site = siteInfo[0];

                    // Database values are HTML-encoded because Literal controls write their text
                    // into the page unescaped.
                    ltSiteName.Text = HttpUtility.HtmlEncode(site.site_name);
                    ltURLPrev.Text = HttpUtility.HtmlEncode(site.site_url_prev);
                    ltURLProd.Text = HttpUtility.HtmlEncode(site.site_url_prod);
                    ltSvcPrev.Text = HttpUtility.HtmlEncode(site.site_svc_prev);
                    ltSvcProd.Text = HttpUtility.HtmlEncode(site.site_svc_prod);
                    // A null isActive converts to false, so the literal reads "No" and the proceed
                    // link stays hidden.
                    isActive.Text = "No";
                    if (Convert.ToBoolean(site.isActive) == true)
                        isActive.Text = "Yes";

                    // Staff can only go on to the CMS for an active site.
                    if (Convert.ToBoolean(site.isActive) == true)
                        lnkProceed.Visible = true;

                    // The second lookup, which returns the shared site and user list, uses the
                    // same err round trip as the first.
                    err = ControlError;
                    List<sp_site_selectResult> site_users_list = SiteUtility.WebsitesUsers(ref err);
                    ControlError = err;

                    // A failure here leaves the summary showing with the edit link hidden.
                    if (site_users_list == null)
                    {
                        this.LogErrorEvent?.Invoke(ControlError);
                        return;
                    }

                    // Keeps the rows of the shared site and user list that belong to this site and
                    // the signed-in account. If no row matches, the edit link stays hidden and an
                    // error is logged.
                    var site_users_filtered = from x in site_users_list
                                                   where CheckSiteUserVisibility(x)
                                                   select x;

                    // The query is deferred. Count() runs the filter once, and ElementAtOrDefault
                    // runs it again from the start over the same list.
                    if (site_users_filtered.Count() == 0)
                    {
                        this.LogErrorEvent?.Invoke("Site account information is not found");
                        return;
                    }

                    // The edit link's visibility follows the isSiteAdmin flag of the first
                    // matching row.
                    lnkEdit.Visible = (bool)site_users_filtered.ElementAtOrDefault(0).isSiteAdmin;
                }
            }
        }
        catch (Exception ex)
        {
            // The message and stack trace are joined with "<br />", so the host is expected to
            // render the text as markup.
            this.LogErrorEvent?.Invoke(ex.Message + "<br />" + ex.StackTrace);
        }
    }

    #region "websites - user access - data retrieval"

    /// <summary>
    /// Rows with no account id never match, even though comparing two nulls with == would otherwise
    /// count as equal.
    /// </summary>
    private bool CheckSiteUserVisibility(sp_site_selectResult x)
    {
        // For example, with SiteID 7 and a signed-in account id of 3, a row with site 7 and
        // account 3 passes, while rows with site 7 and account 5, or site 8 and account 3, do not.
        return x.site_id == SiteID && x.account_id.HasValue && x.account_id == SiteUtility.AccountID;
    }

    #endregion

    /// <summary>
    /// Closing only raises the event. SiteID and the other ViewState values stay until the host
    /// opens another site.
    /// </summary>
    protected void lnkClose_Click(object sender, System.EventArgs e)
    {
        CloseMyselfEvent?.Invoke();
    }

    protected void lnkEdit_Click(object sender, System.EventArgs e)
    {
        try
        {
            string err = ControlError;
            // The int cast throws when SiteID is null, and the catch below logs it.
            List<sp_site_selectResult> siteInfo = SiteUtility.GetSiteInfo((int)SiteID, ref err);
            ControlError = err;

            // A failed lookup returns before any visibility changes, so the current view is left
            // as it was.
            if (siteInfo == null)
            {
                this.LogErrorEvent?.Invoke(ControlError);
                return;
            }

            trEdit.Visible = true;
            trSiteInfo.Visible = false;
            btDelete.Visible = false;
            // account admin gets to activate site
            if (Convert.ToBoolean(SiteUtility.isAccountAdmin))
                btActive.Visible = true;
            // Close-edit is shown only here, so it appears when an existing site is being edited
            // and never on the new-site form that OpenSite sets up.
            lnkCloseEdit.Visible = true;

            // Only the first row is read, and an empty list throws into the catch.
            var site = siteInfo[0];
            // The current active state is kept in ViewState, so btActive_Click knows on the next
            // postback whether to activate or deactivate without reading the database again.
            isSiteActive = site.isActive;
            site_name.Text = site.site_name;
            site_max_file_size.Text = site.site_max_file_size.ToString();
            site_url_prev.Text = site.site_url_prev;
            site_url_prod.Text = site.site_url_prod;
            site_svc_prev.Text = site.site_svc_prev;
            site_svc_prod.Text = site.site_svc_prod;

            // A null isActive makes this cast throw, and the catch below then logs the error.
            btActive.Text = Convert.ToString(Interaction.IIf((bool)isSiteActive, "deactivate", "activate"));
            btActive.CssClass = Convert.ToString(Interaction.IIf((bool)isSiteActive, "button_red", "button_green"));

            // don't give an opportunity to delete site that has boxes
            if (site.BoxCounter == 0 && SiteUtility.isAccountAdmin == true)
            {
                btDelete.Visible = true;
            }

            // The boxes were just filled from the stored row, so each link appears when its stored
            // address is not blank. SiteID is set at this point, so the cache links follow the
            // same rule.
            ToggleLinks(this.lnk_site_url_prev, this.site_url_prev);
            ToggleLinks(this.lnk_site_svc_prev, this.site_svc_prev);
            ToggleLinks(this.lnk_site_url_prod, this.site_url_prod);
            ToggleLinks(this.lnk_site_svc_prod, this.site_svc_prod);
            ToggleLinks(this.lnk_svc_prev_content, this.site_svc_prev);
            ToggleLinks(this.lnk_svc_prev_file, this.site_svc_prev);
            ToggleLinks(this.lnk_svc_prod_content, this.site_svc_prod);
            ToggleLinks(this.lnk_svc_prod_file, this.site_svc_prod);
        }
        catch (Exception ex)
        {
            // Any exception, including the failed int cast of a null SiteID, ends here. The form
            // is left as far as it got.
            this.LogErrorEvent?.Invoke(ex.Message + "<br />" + ex.StackTrace);
        }
    }

    /// <summary>
    /// Flips the active state recorded when the edit form was opened: true becomes false, while
    /// false or null becomes true.
    /// </summary>
    protected void btActive_Click(object sender, EventArgs e)
    {
        try
        {
            // The defaults describe activation and flip only when the recorded state is true.
            string state = "activated";
            bool? active_flag = true;

            if (isSiteActive == true)
            {
                state = "deactivated";
                active_flag = false;
            }

            int? ret_code;
            string err = ControlError;
            // The call receives the flipped flag and the signed-in account name. A null return
            // code is treated as failure, the text then in ControlError is logged, and nothing
            // else changes.
            ret_code = BXMCSDBLayer.PI.ActivateDeactivateSite(SiteID, active_flag, SiteUtility.AccountName, ref err);
            ControlError = err;
            if (ret_code == null)
            {
                this.LogErrorEvent?.Invoke(ControlError);
                return;
            }

            // The cached site and user list is cleared before reopening, so OpenSite and the
            // host's reload see the new state.
            HttpContext.Current.Application["WebsitesUsers"] = null;

            // Reopening returns to the read-only view, where the proceed link now follows the new
            // state.
            OpenSite(SiteID);

            // The message names the direction taken. For example, a site recorded as active
            // produces "Site has been deactivated.".
            this.LogSuccessReloadSitesEvent?.Invoke("Site has been " + state + ".");
        }
        catch (Exception ex)
        {
            // The host's handlers are invoked inside the try, so an exception thrown by one of
            // them is also caught and logged here.
            this.LogErrorEvent?.Invoke(ex.Message + "<br />" + ex.StackTrace);
        }
    }

    /// <summary>
    /// The order matters here: the shared cache is cleared first, then the host reloads its site
    /// list, and only then is it asked to close this control.
    /// </summary>
    protected void btDelete_Click(object sender, EventArgs e)
    {
        try
        {
            int? ret_code;

            string err = ControlError;
            // A null return code is treated as failure. The cache entry and the host are then left
            // untouched.
            ret_code = BXMCSDBLayer.PI.DeleteSite(SiteID, SiteUtility.AccountName, ref err);
            ControlError = err;
            if (ret_code == null)
            {
                this.LogErrorEvent?.Invoke(ControlError);
                return;
            }

            HttpContext.Current.Application["WebsitesUsers"] = null;

            this.LogSuccessReloadSitesEvent?.Invoke("Site has been deleted.");
            this.CloseMyselfEvent?.Invoke();
        }
        catch (Exception ex)
        {
            // Exceptions from the delete call or from the host's handlers for the reload and close
            // events land here.
            this.LogErrorEvent?.Invoke(ex.Message + "<br />" + ex.StackTrace);
        }
    }

    protected void btUpdate_Click(object sender, System.EventArgs e)
    {
        try
        {
            // Every value is trimmed before the checks, so spaces around it are never saved.
            string site_name_val = site_name.Text.Trim();
            string site_max_file_size_val = site_max_file_size.Text.Trim();

            string site_url_prev_def = site_url_prev.Text.Trim();
            string site_url_prod_def = site_url_prod.Text.Trim();
            string site_svc_prev_def = site_svc_prev.Text.Trim();
            string site_svc_prod_def = site_svc_prod.Text.Trim();

            // trim off trailing slash
            site_url_prev_def = site_url_prev_def.EndsWith("/") ? site_url_prev_def.Substring(0, site_url_prev_def.Length - 1) : site_url_prev_def;
            // Only one trailing slash is removed, so an entry ending in two slashes is saved with
            // one.
            site_url_prod_def = site_url_prod_def.EndsWith("/") ? site_url_prod_def.Substring(0, site_url_prod_def.Length - 1) : site_url_prod_def;
            site_svc_prev_def = site_svc_prev_def.EndsWith("/") ? site_svc_prev_def.Substring(0, site_svc_prev_def.Length - 1) : site_svc_prev_def;
            site_svc_prod_def = site_svc_prod_def.EndsWith("/") ? site_svc_prod_def.Substring(0, site_svc_prod_def.Length - 1) : site_svc_prod_def;

            // The blank check runs after slash trimming, so an entry of just "/" counts as empty
            // and is rejected.
            if (
                (site_name_val == "") || (site_max_file_size_val == "") || (site_url_prev_def == "") || (site_url_prod_def == "") || (site_svc_prev_def == "") || (site_svc_prod_def == "")
                )
            {
                // Nothing is saved when any field is blank, and the form keeps the typed values.
                this.LogErrorEvent?.Invoke("Please fill out all fields");
                return;
            }

            // site max file size 
            if (Information.IsNumeric(site_max_file_size_val) == false)
            {
                this.LogErrorEvent?.Invoke("Invalid max file size value - must be a whole positive number");
                return;
            }

            // A value beyond the Int64 range makes Convert.ToInt64 throw, and the catch logs the
            // exception text.
            var site_max_file_size_val_num = Convert.ToInt64(site_max_file_size_val);
            // Zero and negative sizes are refused here, so any stored size is at least 1.
            if (site_max_file_size_val_num <= 0)
            {
                this.LogErrorEvent?.Invoke("Invalid max file size value - must be a whole positive number");
                return;
            }

            // The save object takes the trimmed and slash-stripped values and records the
            // signed-in account name as the modifying user.
            var site = new BXCMSObjectUtility.SiteUpdate
            {
                site_name = site_name_val,
                site_url_prev = site_url_prev_def,
                site_url_prod = site_url_prod_def,
                site_svc_prev = site_svc_prev_def,
                site_svc_prod = site_svc_prod_def,
                site_max_file_size = site_max_file_size_val_num,
                modUser = SiteUtility.AccountName
            };

            // update site
            int? inserted_id = SiteID;

            // dberr_val plays the same role as err elsewhere: ControlError goes in and the call's
            // error text comes out.
            var dberr_val = ControlError;
            int? ret_code;
            // inserted_id goes in as the current SiteID, which is null for a new site, and comes
            // back by ref. A negative result is one of the duplicate codes handled below, and any
            // other result becomes SiteID.
            ret_code = BXMCSDBLayer.PI.UpdateSite(ref inserted_id, site, ref dberr_val);

            ControlError = dberr_val;

            if (ret_code == null)
            {
                this.LogErrorEvent?.Invoke(ControlError);
                return;
            }

            // site name already exists - inside of the stored procedure
            if (inserted_id < 0)
            {
                var err_msg_up = "";

                // -1, -2 and -3 each name the field that clashes. Any other negative value, such
                // as -4, falls through to the generic message.
                if (inserted_id == -1)
                {
                    err_msg_up = "Site name already exists for another site";
                }
                else if (inserted_id == -2)
                {
                    err_msg_up = "Site preview URL already exists for another site";
                }
                else if (inserted_id == -3)
                {
                    err_msg_up = "Site production URL already exists for another site";
                }
                else
                {
                    err_msg_up = "Unknown Error!";
                }

                // Returning here leaves SiteID unchanged and the form showing the typed values, so
                // the clashing field can be corrected and saved again.
                this.LogErrorEvent?.Invoke(err_msg_up);
                return;
            }

            // Storing the returned id makes a newly created site the open one, so the reopen below
            // shows its summary.
            SiteID = inserted_id;

            // we need to reload sites whenever update is made
            HttpContext.Current.Application["WebsitesUsers"] = null;

            // Reopening switches back to the read-only view and reloads the values as the database
            // now holds them, not as they were typed.
            OpenSite(SiteID);
            // update web sites
            this.LogSuccessReloadSitesEvent?.Invoke("Site has been saved.");
        }
        catch (Exception ex)
        {
            // The host's handler for the reload event runs inside the try, so an exception thrown
            // by it is also logged here.
            this.LogErrorEvent?.Invoke(ex.Message + "<br />" + ex.StackTrace);
        }
    }

    protected void lnkProceed_Click(object sender, EventArgs e)
    {
        // Reached only from the read-only view, where this link appears only for a loaded active
        // site, so SiteID is set at that point.
        ProceedToCMSEvent?.Invoke((int)this.SiteID);
    }

    /// <summary>
    /// Cancelling an edit just reloads the site. A new site with a null id therefore comes back as
    /// a blank form.
    /// </summary>
    protected void lnkCloseEdit_Click(object sender, EventArgs e)
    {
        OpenSite(SiteID);
    }

    #region "toggle links"

    protected void site_url_prev_TextChanged(object sender, EventArgs e)
    {
        // The sender is cast back to the box that raised the event. In this class this handler is
        // attached only to site_url_prev.
        ToggleLinks(this.lnk_site_url_prev, (TextBox)sender);
    }

    protected void site_svc_prev_TextChanged(object sender, EventArgs e)
    {
        // The test link needs only text, so it appears for a new site as well.
        ToggleLinks(this.lnk_site_svc_prev, (TextBox)sender);
        // Cache links pass true, so they stay hidden while a new, unsaved site is being entered.
        ToggleLinks(this.lnk_svc_prev_content, (TextBox)sender, true);
        ToggleLinks(this.lnk_svc_prev_file, (TextBox)sender, true);
    }

    protected void site_url_prod_TextChanged(object sender, EventArgs e)
    {
        ToggleLinks(this.lnk_site_url_prod, (TextBox)sender);
    }

    protected void site_svc_prod_TextChanged(object sender, EventArgs e)
    {
        // This updates the same three links as the preview handler, but for production.
        ToggleLinks(this.lnk_site_svc_prod, (TextBox)sender);
        ToggleLinks(this.lnk_svc_prod_content, (TextBox)sender, true);
        ToggleLinks(this.lnk_svc_prod_file, (TextBox)sender, true);
    }

    /// <summary>
    /// Shows a link only when its text box holds non-blank text. With isSiteIDRequired the site
    /// must also already be saved (SiteID set). The cache-clearing links work from the stored
    /// service URL, not the typed one, so they have nothing to act on before the first save.
    /// </summary>
    private void ToggleLinks(LinkButton lnk, TextBox txt, bool isSiteIDRequired = false)
    {
        // The link is hidden first, so each call decides its visibility from scratch. For example,
        // a box holding only spaces trims to "" and the link stays hidden.
        lnk.Visible = false;
        if (isSiteIDRequired == false)
        {
            if (txt.Text.Trim() != "")
            {
                lnk.Visible = true;
            }
        }
        else
        {
            if (SiteID != null && txt.Text.Trim() != "")
            {
                lnk.Visible = true;
            }
        }
    }

    #endregion

    #region "test connection"

    protected void lnk_site_url_prev_Click(object sender, EventArgs e)
    {
        // Each test handler passes its own box, so the four links never test each other's
        // addresses.
        doTestURL(this.site_url_prev);
    }

    protected void lnk_site_svc_prev_Click(object sender, EventArgs e)
    {
        doTestURL(this.site_svc_prev);
    }

    protected void lnk_site_url_prod_Click(object sender, EventArgs e)
    {
        doTestURL(this.site_url_prod);
    }

    protected void lnk_site_svc_prod_Click(object sender, EventArgs e)
    {
        doTestURL(this.site_svc_prod);
    }

    /// <summary>
    /// This tests the text currently in the box, which may be unsaved, not the stored address. The
    /// text is HTML-encoded because the log messages are rendered as markup, as the "&lt;br /&gt;"
    /// used in error messages shows.
    /// </summary>
    private void doTestURL(TextBox txt)
    {
        // The trimmed text is tested, and the message repeats it encoded, so an address containing
        // markup characters is printed as typed.
        string v_URL = txt.Text.Trim();
        string err = ControlError;
        var retcode = SiteUtility.isValidLink(v_URL, ref err);
        ControlError = err;
        if (retcode == false)
        {
            // On failure the message is the error text, a colon and the address. For example,
            // error text E for box text X reads "E: X".
            this.LogErrorEvent?.Invoke(ControlError + ": " + HttpUtility.HtmlEncode(txt.Text.Trim()));
        }
        else
            this.LogSuccessEvent?.Invoke("URL " + HttpUtility.HtmlEncode(txt.Text.Trim()) + " is OK");
    }

    #endregion

    #region "image store"

    protected void lnk_svc_prev_file_Click(object sender, EventArgs e)
    {
        // false selects the preview service address in GetServiceURL, and the production handler
        // below passes true.
        doClearImageStore(false);
    }

    protected void lnk_svc_prod_file_Click(object sender, EventArgs e)
    {
        doClearImageStore(true);
    }

    /// <summary>
    /// The URL comes from the database through GetServiceURL, so edits not yet saved have no effect
    /// here. A null result means the cause was already logged, or no site is open, so the method
    /// returns quietly.
    /// </summary>
    private void doClearImageStore(bool isProduction)
    {
        // GetServiceURL reads the site again, so this click costs one site lookup plus the clear
        // call.
        string serviceURL = GetServiceURL(isProduction);

        if (serviceURL == null)
            return;

        string err = ControlError;
        // ClearUpImageStore is given only the service address and reports back through its return
        // value and err.
        var retcode = SiteUtility.ClearUpImageStore(serviceURL, ref err);
        ControlError = err;

        // A false result logs the text left in ControlError, and any other result reports success.
        if (retcode == false)
            this.LogErrorEvent?.Invoke(ControlError);
        else
            this.LogSuccessEvent?.Invoke("File cache has been cleared for this site.");
    }

    #endregion

    #region "content store"

    protected void lnk_svc_prev_content_Click(object sender, EventArgs e)
    {
        // Preview and production differ only in this flag, which picks the matching service and
        // site columns.
        doClearContentCache(false);
    }

    protected void lnk_svc_prod_content_Click(object sender, EventArgs e)
    {
        doClearContentCache(true);
    }

    /// <summary>
    /// Each content box of the site is cleared in turn against the stored service URL and site URL
    /// of the chosen environment.
    /// </summary>
    private void doClearContentCache(bool isProduction)
    {
        // The two addresses come from separate lookups of the same site, so the site is read twice
        // before the boxes are listed. A null from either lookup stops the method, and it has
        // already been logged if a lookup failed.
        string serviceURL = GetServiceURL(isProduction);

        if (serviceURL == null)
            return;

        string siteURL = GetSiteURL(isProduction);
        if (siteURL == null)
            return;

        // get content boxes of this site
        int? box_id = null;
        // Only the site id is given a value. The box id and the active flag are passed as null.
        bool? isBoxActive = null;

        string err = ControlError;
        List<sp_contentbox_selectResult> contentbox = BXMCSDBLayer.PI.GetContentBox(box_id, isBoxActive, SiteID, ref err);
        ControlError = err;

        // A null list is treated as failure. An empty list is handled separately below.
        if (contentbox == null)
        {
            this.LogErrorEvent?.Invoke(ControlError);
            return;
        }

        // An empty box list is reported as an error rather than as success, so staff are not told
        // a cache was cleared when nothing was sent.
        if (contentbox.Count == 0)
        {
            this.LogErrorEvent?.Invoke("No content containers are currently set up for this site.");
            return;
        }

        foreach (var item in contentbox)
        {
            // Each box URL is the stored site URL followed by the box's relative URL. For example,
            // a site URL ending in "/shop" and a relative URL of "/news" give a result ending in
            // "/shop/news". Saving strips one trailing slash from the site URL, which keeps such a
            // join from doubling the slash.
            var box_rel_url = siteURL + item.box_relative_url;

            err = ControlError;
            // ControlError is refreshed from each call, so after a failure it holds that box's
            // error text.
            bool cleared = SiteUtility.ClearUpBoxCache(item.box_id, serviceURL, box_rel_url, ref err);
            ControlError = err;

            // Processing stops at the first failure. Boxes before it have already been cleared and
            // stay cleared, and no success message is raised.
            if (cleared == false)
            {
                this.LogErrorEvent?.Invoke(ControlError);
                return;
            }
        }

        // This is reached only when every box was cleared, since any failure returns early.
        this.LogSuccessEvent?.Invoke("Content cache has been cleared for this site.");
    }

    // get selected website

    private string GetServiceURL(bool isProduction)
    {
        // With no site open there is nothing to look up. Null is returned without logging, and
        // callers treat null as "stop".
        if (SiteID == null)
            return null;

        // The lookup repeats the err round trip used in OpenSite, but this method checks for an
        // empty list itself instead of relying on an exception.
        string err = ControlError;
        List<sp_site_selectResult> siteInfo = SiteUtility.GetSiteInfo(Convert.ToInt32(SiteID), ref err);
        ControlError = err;

        if (siteInfo == null)
        {
            this.LogErrorEvent?.Invoke(ControlError);
            return null;
        }

        // An empty list is logged as not found and null is returned, which stops the caller.
        if (siteInfo.Count == 0)
        {
            this.LogErrorEvent?.Invoke("Item not found - unknown error.");
            return null;
        }

        // IIf evaluates both arguments, so both columns are read whichever environment is asked
        // for. The chosen one is then converted to a string.
        return Convert.ToString(Interaction.IIf(isProduction, siteInfo[0].site_svc_prod, siteInfo[0].site_svc_prev));
    }

    /// <summary>
    /// Same lookup as GetServiceURL, but it returns the preview or production site address instead
    /// of the service endpoint.
    /// </summary>
    private string GetSiteURL(bool isProduction)
    {
        // The null-id, null-list and empty-list exits match GetServiceURL, and each returns null
        // to stop the caller.
        if (SiteID == null)
            return null;

        string err = ControlError;
        List<sp_site_selectResult> siteInfo = SiteUtility.GetSiteInfo(Convert.ToInt32(SiteID), ref err);
        ControlError = err;

        if (siteInfo == null)
        {
            this.LogErrorEvent?.Invoke(ControlError);
            return null;
        }

        if (siteInfo.Count == 0)
        {
            this.LogErrorEvent?.Invoke("Item not found - unknown error.");
            return null;
        }

        // Only the site URL columns differ from GetServiceURL, and isProduction true picks
        // site_url_prod.
        return Convert.ToString(Interaction.IIf(isProduction, siteInfo[0].site_url_prod, siteInfo[0].site_url_prev));
    }

    #endregion
}
