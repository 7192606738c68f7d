// Stands in for the image gallery of the FreeTextBox editor (FreeTextBoxControls.ImageGallery), which
// can't be had here. On ftb.imagegallery.aspx?rif=<folder, virtual path>&cif=<textarea id> it lists the
// folder's images, uploads one, and puts <img src="..." /> into the opener's textarea. Only folders
// inside the application's BXCMS_ContentFolder are served.
using System;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace FreeTextBoxControls
{
    public class ImageGallery : Control, INamingContainer
    {
        FileUpload file;
        string message = "";

        // Accepted extensions, comma separated, as in the ACCEPTED_FILE_TYPES setting.
        public string AcceptedFileContents
        {
            get { return (string)ViewState["AcceptedFileContents"] ?? "gif,jpg,jpeg,png"; }
            set { ViewState["AcceptedFileContents"] = value; }
        }

        // Bytes; 0 sets no limit.
        public int MaxFileSize
        {
            get { return (int?)ViewState["MaxFileSize"] ?? 0; }
            set { ViewState["MaxFileSize"] = value; }
        }

        // Whether an upload creates a missing folder.
        public bool isCreateFolder
        {
            get { return (bool?)ViewState["isCreateFolder"] ?? false; }
            set { ViewState["isCreateFolder"] = value; }
        }

        string VirtualFolder { get { return (Page.Request.QueryString["rif"] ?? "").TrimEnd('/'); } }

        // The physical folder of rif, or null (with a message) when it lies outside BXCMS_ContentFolder.
        string PhysicalFolder()
        {
            try
            {
                string root = Path.GetFullPath(Page.Server.MapPath("~/BXCMS_ContentFolder"));
                string dir = Path.GetFullPath(Page.Server.MapPath(VirtualFolder));
                if (dir.Equals(root, StringComparison.OrdinalIgnoreCase)
                    || dir.StartsWith(root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                    return dir;
            }
            catch (Exception) { }
            message = "This folder can't be browsed.";
            return null;
        }

        bool Accepts(string ext)
        {
            return AcceptedFileContents.Split(',').Any(a => a.Trim().TrimStart('.').Equals(ext, StringComparison.OrdinalIgnoreCase));
        }

        protected override void CreateChildControls()
        {
            file = new FileUpload { ID = "file" };
            Button upload = new Button { ID = "upload", Text = "Upload" };
            upload.Click += Upload_Click;
            Controls.Add(file);
            Controls.Add(upload);
        }

        void Upload_Click(object sender, EventArgs e)
        {
            string dir = PhysicalFolder();
            if (dir == null) return;
            if (!file.HasFile) { message = "Choose a file to upload."; return; }
            string name = Path.GetFileName(file.FileName).ToLowerInvariant();
            if (!Accepts(Path.GetExtension(name).TrimStart('.')))
                message = "Refused: only these file types are accepted: " + AcceptedFileContents + ".";
            else if (MaxFileSize > 0 && file.PostedFile.ContentLength > MaxFileSize)
                message = "Refused: the file is larger than " + MaxFileSize + " bytes.";
            else if (!Directory.Exists(dir) && !isCreateFolder)
                message = "The folder does not exist.";
            else
            {
                Directory.CreateDirectory(dir);
                file.SaveAs(Path.Combine(dir, name));
                message = "Uploaded " + name + ".";
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (Page.Form != null) Page.Form.Enctype = "multipart/form-data";
        }

        protected override void Render(HtmlTextWriter writer)
        {
            string dir = PhysicalFolder();
            writer.Write("<script type=\"text/javascript\">function ftbInsert(src){var t=window.opener&&window.opener.document.getElementById('"
                + HttpUtility.JavaScriptStringEncode(Page.Request.QueryString["cif"] ?? "")
                + "');if(t){var p=t.selectionEnd==null?t.value.length:t.selectionEnd;t.value=t.value.slice(0,p)+'<img src=\"'+src+'\" />'+t.value.slice(p);}window.close();return false;}</script>");
            writer.Write("<p>" + HttpUtility.HtmlEncode(message) + "</p>");
            if (dir == null) return;
            writer.Write("<p>Folder: " + HttpUtility.HtmlEncode(VirtualFolder) + "</p><p>");
            RenderChildren(writer);
            writer.Write("</p><ul>");
            if (Directory.Exists(dir))
                foreach (string path in Directory.GetFiles(dir).Where(f => Accepts(Path.GetExtension(f).TrimStart('.'))).OrderBy(f => f))
                {
                    string src = VirtualFolder + "/" + Path.GetFileName(path);
                    writer.Write("<li><img src=\"" + HttpUtility.HtmlAttributeEncode(src) + "\" height=\"60\" alt=\"\" /> "
                        + HttpUtility.HtmlEncode(Path.GetFileName(path)) + " <a href=\"#\" onclick=\""
                        + HttpUtility.HtmlAttributeEncode("return ftbInsert('" + HttpUtility.JavaScriptStringEncode(src) + "');") + "\">insert</a></li>");
                }
            writer.Write("</ul>");
        }
    }
}
