// Stands in for the FreeTextBox editor control (FreeTextBoxControls.FreeTextBox), which can't be had
// here: a plain textarea whose posted HTML comes back as Text, and a link that opens
// ftb.imagegallery.aspx?rif=<ImageGalleryPath>&cif=<textarea id>[&mfs=<MaxFileSize>] in a popup.
using System.Collections.Specialized;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace FreeTextBoxControls
{
    public class FreeTextBox : WebControl, IPostBackDataHandler
    {
        public FreeTextBox() : base(HtmlTextWriterTag.Textarea) { }

        public string Text
        {
            get { return (string)ViewState["Text"] ?? ""; }
            set { ViewState["Text"] = value; }
        }

        // The folder the gallery opens on, a virtual path.
        public string ImageGalleryPath
        {
            get { return (string)ViewState["ImageGalleryPath"] ?? ""; }
            set { ViewState["ImageGalleryPath"] = value; }
        }

        // Bytes; passed on to the gallery when above 0.
        public int MaxFileSize
        {
            get { return (int?)ViewState["MaxFileSize"] ?? 0; }
            set { ViewState["MaxFileSize"] = value; }
        }

        // Class of the textarea.
        public string HtmlModeCssClass { get; set; }

        // Kept for callers; the stand-in has one language.
        public string Language { get; set; }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string posted = postCollection[postDataKey];
            if (posted == null || posted == Text) return false;
            Text = posted;
            return true;
        }

        public void RaisePostDataChangedEvent() { }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Rows, "20");
            if (!string.IsNullOrEmpty(HtmlModeCssClass)) writer.AddAttribute(HtmlTextWriterAttribute.Class, HtmlModeCssClass);
            base.AddAttributesToRender(writer);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            // A browser drops the first line break of a textarea, so one is written before the text;
            // straight to the inner writer, which adds no indentation to the text.
            writer.InnerWriter.Write("\n" + HttpUtility.HtmlEncode(Text));
        }

        protected override void Render(HtmlTextWriter writer)
        {
            base.Render(writer);
            string url = ResolveUrl("~/ftb.imagegallery.aspx") + "?rif=" + HttpUtility.UrlEncode(ImageGalleryPath)
                + "&cif=" + HttpUtility.UrlEncode(ClientID) + (MaxFileSize > 0 ? "&mfs=" + MaxFileSize : "");
            writer.Write("<br /><a href=\"#\" onclick=\"" + HttpUtility.HtmlAttributeEncode("window.open('"
                + HttpUtility.JavaScriptStringEncode(url) + "','ftbgallery','width=700,height=500,scrollbars=yes,resizable=yes');return false;")
                + "\">Insert image</a>");
        }
    }
}
