/*
 * Shows a scanned document inside this wrapper control by swapping its inner control between three
 * viewers: a PDF viewer, a picture editor and an empty placeholder. LoadContent unloads whatever
 * was shown, chooses the viewer from the file extension, and keeps an image's file stream open
 * while the image is on screen. Rotating an image writes its frames to temporary TIFFs, merges
 * them into one multipage TIFF in the portal temp path, and then reloads with an empty path so the
 * original path is kept. Menu and toolbar items are enabled from the loaded state and the frame
 * position, Save raises SaveImage with the current frame, and caption settings go through a small
 * binary layout stream.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using DevExpress.XtraEditors;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using Nortavex.DocumentServer;

namespace Nortavex.Controls {

    [DesignerCategory("SpecializedControls")]
    public class ScanDocumentViewerControl : WindowsWrapperControl, OblaTec.BW2Browser.Forms.ICaptionControl {
        /// <summary>
        /// These keys identify menu items, toolbar buttons and the cases in OnMenuItemClick; both
        /// navigation items use different caption keys when they are added.
        /// </summary>
        private const string ZoomInMenuKey = "ZoomIn";
        private const string ZoomOutMenuKey = "ZoomOut";
        private const string RotateClockwiseMenuKey = "RotateClockwise";
        private const string RotateCounterClockwiseMenuKey = "RotateCounterClockwise";
        private const string SaveMenuKey = "Save";
        private const string NavigatePreviousPageMenuKey = "NavigatePreviousPage";
        private const string NavigateNextPageMenuKey = "NavigateNextPage";

        /// <summary>
        /// Exactly one of these three viewers is the inner control at a time; the constructor
        /// starts with the empty placeholder.
        /// </summary>
        protected DevExpress.XtraPdfViewer.PdfViewer m_PdfViewer;
        protected PictureEdit m_PictureViewer;
        protected System.Windows.Forms.ContainerControl m_DummyViewer;
        protected string m_FileName;
        /// <summary>
        /// Image.FromStream needs its stream for as long as the image is in use, so this stays open
        /// until CloseImageFS runs.
        /// </summary>
        protected FileStream m_ImageFileStream;

        public event EventHandler<SaveImageEventArgs> SaveImage;
        /// <summary>
        /// m_FrameIndex is the zero-based page shown and m_Frames is the page count, both set when
        /// an image loads. A PDF load leaves them unchanged, so navigation items also check the
        /// inner control type.
        /// </summary>
        private int m_FrameIndex;
        private int m_Frames;
        private string m_CaptionKey;
        private Portal m_Portal;

        /// <summary>
        /// The portal taken here supplies the temp path, the hourglass and the trace log used
        /// during rotation.
        /// </summary>
        public ScanDocumentViewerControl(OblaTec.BW2Browser.Forms.ControlContainer c) : base(c) {
            EditItemGUID = "9e61d255-5ccd-4b5e-88b0-d799cd172c36";
            ReadOnly = true;

            AutoAdjustBackColor = false;
            m_DummyViewer = new System.Windows.Forms.ContainerControl();

            m_PdfViewer = new DevExpress.XtraPdfViewer.PdfViewer();
            m_PictureViewer = new PictureEdit();
            m_PictureViewer.Properties.ShowScrollBars = true;
            m_PictureViewer.Properties.ShowMenu = false;
            m_PictureViewer.Properties.AllowScrollViaMouseDrag = true;

            SetInnerControl(m_DummyViewer);
            m_Portal = c.ControlDataProvider.Portal;
        }

        protected static System.Diagnostics.TraceSource tsControls = new System.Diagnostics.TraceSource("Client.Controls");

        /// <summary>
        /// Both viewers release their content before the stream is closed, because the picture
        /// viewer's image still reads from it. Passing false keeps the rotated temp file so it can
        /// be reloaded.
        /// </summary>
        public void UnloadContent(bool deleteTmp = true) {
            m_PdfViewer.CloseDocument();
            m_PictureViewer.Image = null;
            CloseImageFS(deleteTmp);
        }
        string m_FilePath;
        string m_TmpFilePath;
        /// <summary>
        /// The temp file is deleted only when a stream was open, and m_TmpFilePath is cleared only
        /// after a successful delete; any delete error is swallowed.
        /// </summary>
        private void CloseImageFS(bool deleteTmp = true) {
            if (m_ImageFileStream != null) {
                m_ImageFileStream.Close();
                m_ImageFileStream.Dispose();
                if (deleteTmp && !string.IsNullOrEmpty(m_TmpFilePath)) {
                    try {
                        if (System.IO.File.Exists(m_TmpFilePath)) {
                            System.IO.File.Delete(m_TmpFilePath);
                            m_TmpFilePath = "";
                        }
                    } catch (Exception ex) { }
                }
            }
        }
        public void LoadDummyControl() {
            UnloadContent();
            SetInnerControl(m_DummyViewer);
            EnableMenuItems();
        }
        /// <summary>
        /// A non-empty path replaces m_FilePath and drops any rotated temp file. An empty path
        /// reuses m_FilePath and keeps the temp file, so LoadImage reads m_TmpFilePath. For
        /// example, RotatePic calls LoadContent("", 2) to show page 2 of the merged TIFF.
        /// </summary>
        public void LoadContent(string path, int currentFrame = 0) {
            FileInfo fi;
            var deleteTmp = true;
            if (!string.IsNullOrEmpty(path)) {
                m_FilePath = path;
                fi = new System.IO.FileInfo(path);
            }
            else {
                fi = new System.IO.FileInfo(m_FilePath);
                deleteTmp = false;
            }
            UnloadContent(deleteTmp);

            // The comparison ignores case, so ".PDF" also opens the PDF viewer; every other
            // extension is treated as an image.
            if (string.Equals(fi.Extension, ".pdf", StringComparison.InvariantCultureIgnoreCase)) {
                LoadContentPdf();
                SetInnerControl(m_PdfViewer);
            }
            else {
                LoadContentPic();
                SetInnerControl(m_PictureViewer);
                // This is set after LoadContentPic because LoadImage resets the index to 0.
                m_FrameIndex = currentFrame;
                LoadImageFrame();
            }

            InnerControl.Visible = true;
            EnableMenuItems();
        }
        private void LoadContentPdf() {
            tsControls.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Loading pdf document from the following location: {0}", m_FilePath);

            // A load failure is only traced, so the viewer stays empty and IsDocumentLoaded
            // reports false.
            try {
                m_PdfViewer.LoadDocument(m_FilePath);
            }
            catch (Exception ex) {
                tsControls.TraceEvent(System.Diagnostics.TraceEventType.Error, 1, "Failed to load pdf document from [{0}]: {1}", m_FilePath, ex);
            }
        }
        /// <summary>
        /// Saves each page of the current image as its own TIFF in the portal temp path, named from
        /// the caller's Random, and returns the paths in page order. An image must be loaded. The
        /// active frame is left on the last page.
        /// </summary>
        public List<string> GetImageFilePathList(System.Random random) {
            List<string> result = new List<string>();
            string path = m_Portal.TempPath;
            for (int i = 0; i < m_Frames; i++) {
                string filePath = Path.Combine(path, random.Next().ToString() + ".tif");
                m_PictureViewer.Image.SelectActiveFrame(FrameDimension.Page, i);
                m_PictureViewer.Image.Save(filePath, ImageFormat.Tiff);
                result.Add(filePath);
            }
            return result;
        }
        private Image LoadImage() {
            Image img;
            string fileName;
            // A rotated temp file takes priority over the original path.
            if (!string.IsNullOrEmpty(m_TmpFilePath))
                fileName = m_TmpFilePath;
            else
                fileName = m_FilePath;

            m_ImageFileStream = new FileStream(fileName,
                                        FileMode.Open, FileAccess.Read, FileShare.Read);
            img = Image.FromStream(m_ImageFileStream);
            m_FrameIndex = 0;
            m_Frames = img.GetFrameCount(FrameDimension.Page);

            // m_FileName comes only from the original file, so repeated rotations keep building
            // their output name from it rather than from a random temp name.
            if (string.IsNullOrEmpty(m_TmpFilePath)) {
                //get filename
                FileInfo fi = new FileInfo(fileName);
                m_FileName = fi.Name;
            }
            return img;
        }
        private void LoadContentPic() {
            tsControls.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Loading image from the following location: {0}", m_FilePath);
            try {
                // On failure the error is traced and Image stays null, which disables the rotate
                // and zoom items.
                m_PictureViewer.Image = LoadImage();
            }
            catch (Exception ex) {
                tsControls.TraceEvent(System.Diagnostics.TraceEventType.Error, 1, "Failed to load image from [{0}]: {1}", m_FilePath, ex);
            }
        }

        private bool IsDocumentLoaded {
            get {
                // True when either viewer holds content, which is why one condition gates both PDF
                // and image actions.
                return (m_PdfViewer != null && !string.IsNullOrEmpty(m_PdfViewer.DocumentFilePath))
                        || (m_PictureViewer != null && m_PictureViewer.Image != null);
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void OnDispose() {
            // The stream is closed before the picture viewer is disposed, and any temp file is
            // deleted with it.
            m_PdfViewer.Dispose();
            CloseImageFS();
            m_PictureViewer.Dispose();
            base.OnDispose();
        }

        // Menu Items
        protected override void OnConfigureMenuItems() {
            // Arguments are key, caption key, icon name and an empty string; the navigation items
            // use their own caption keys.
            MenuItem.Add(RotateClockwiseMenuKey, RotateClockwiseMenuKey, "redo", "");
            MenuItem.Add(RotateCounterClockwiseMenuKey, RotateCounterClockwiseMenuKey, "undo", "");
            MenuItem.Add(ZoomInMenuKey, ZoomInMenuKey, "zoom_plus", "");
            MenuItem.Add(ZoomOutMenuKey, ZoomOutMenuKey, "zoom_minus", "");
            MenuItem.Add(NavigatePreviousPageMenuKey, "Navigate_PrevPage", "ArrowLeft", "");
            MenuItem.Add(NavigateNextPageMenuKey, "Navigate_NextPage", "ArrowRight", "");
            MenuItem.Add(SaveMenuKey, SaveMenuKey, "folder_saveto", "");
        }
        protected override void OnConfigureToolBar(ToolBar toolbar) {
            foreach (string key in new string[] { RotateClockwiseMenuKey, RotateCounterClockwiseMenuKey,
            ZoomInMenuKey, ZoomOutMenuKey, NavigatePreviousPageMenuKey, NavigateNextPageMenuKey, SaveMenuKey  }) {
                // Only items that exist and are not already on the toolbar are added, so
                // configuring again adds no duplicates.
                if (MenuItem.get_Item(key) != null)
                    if (!toolbar.get_Exists(key))
                        toolbar.Add(MenuItem.get_Item(key), false, 0);
            }
            EnableMenuItems();
        }
        private void EnableMenuItems() {
            // Rotate and zoom need any loaded document, PDF or image.
            var pdfEnabled = this.IsDocumentLoaded;

            var pdfItems = new string[] { RotateClockwiseMenuKey, RotateCounterClockwiseMenuKey,
            ZoomInMenuKey, ZoomOutMenuKey };

            foreach (string key in pdfItems) {
                if (MenuItem.get_Item(key) != null)
                    MenuItem.get_Item(key).Enabled = pdfEnabled;
            }
            // For example, with m_Frames = 3 and m_FrameIndex = 2, Previous is enabled and Next is
            // disabled. A single-page image disables both.
            if (MenuItem.get_Item(NavigatePreviousPageMenuKey) != null)
                MenuItem.get_Item(NavigatePreviousPageMenuKey).Enabled = !(InnerControl is DevExpress.XtraPdfViewer.PdfViewer) && (m_Frames > 1 && m_FrameIndex > 0);
            if (MenuItem.get_Item(NavigateNextPageMenuKey) != null)
                MenuItem.get_Item(NavigateNextPageMenuKey).Enabled = !(InnerControl is DevExpress.XtraPdfViewer.PdfViewer) && (m_Frames > 1 && m_FrameIndex < m_Frames-1);

            // Save is available only once a rotated temp file exists.
            if (MenuItem.get_Item(SaveMenuKey) != null)
                MenuItem.get_Item(SaveMenuKey).Enabled = !string.IsNullOrEmpty(m_TmpFilePath);
        }
        public void RotatePdf(int angle) {
            // Angles accumulate, and counterclockwise rotation is done by adding 270.
            m_PdfViewer.RotationAngle += angle;
        }
        public void RotatePic(RotateFlipType angle) {
            // Clones every page, rotates all pages or only the current one, writes each page to a
            // temp TIFF, merges them into a multipage TIFF and reloads it at the same page.
            // EndHourglass in the finally block runs even if a step throws.
            m_Portal.Application.Hourglass();
            Random rnd = new Random();
            string path = m_Portal.TempPath;
            // outputFilename is passed by ref to SaveAsMultipageTiff, so the merged file's final
            // path is whatever that call leaves in it.
            string outputFilename = Path.Combine(path, rnd.Next() + "_" + m_FileName);
            try
            {
                List<string> l = new List<string>();
                Image[] img = new Image[m_Frames];
                for (int i = 0; i < m_Frames; i++) {
                    m_PictureViewer.Image.SelectActiveFrame(FrameDimension.Page, i);
                    img[i] = (Image)m_PictureViewer.Image.Clone();
                }
                // Selecting each page for cloning moved the active frame, so the shown page is
                // restored here.
                m_PictureViewer.Image.SelectActiveFrame(FrameDimension.Page, m_FrameIndex);

                var confirmed = true;
                // Only multipage images ask; the default answer is Yes, and No rotates just the
                // current page.
                if (m_Frames > 1) confirmed = Container.BusinessItem.Ask<IInteractive>(YesNoResult.Yes, "AskRotateAll", "Prime", false, null, null) == YesNoResult.Yes;
                for (int i = 0; i < m_Frames; i++) {
                    var filePath = Path.Combine(path, rnd.Next() + ".tif");
                    if (confirmed) {
                        img[i].RotateFlip(angle);
                    }
                    else if (i == m_FrameIndex) {
                        img[i].RotateFlip(angle);
                    }
                    // Unrotated pages are still written, so the merged file always has every page.
                    img[i].Save(filePath, ImageFormat.Tiff);
                    l.Add(filePath);
                }

                ImageConversions.SaveAsMultipageTiff(l, ref outputFilename);

                // Each per-page file is deleted on its own; a failure is logged and the loop goes
                // on.
                foreach (string f in l) {
                    try {
                        File.Delete(f);
                    }
                    catch (Exception ex) {
                        m_Portal.Trace.Log(ex, "Failed to delete temporary image file", null);
                    }
                }

                // This must be set before LoadContent("") so that LoadImage opens the merged file
                // instead of the original.
                m_TmpFilePath = outputFilename;
                LoadContent("", m_FrameIndex);
            } finally {
                m_Portal.Application.EndHourglass();
            }
        }
        public void ZoomPdf(float factor) {
            // Factors 1.25 and 0.8 cancel out, so zooming in and then out returns the PDF to its
            // previous zoom.
            m_PdfViewer.ZoomFactor *= (float)factor;
        }
        protected override void OnMenuItemClick(string key, System.Windows.Forms.MouseButtons button) {
            // Focus goes back to the viewer after a toolbar click.
            InnerControl.Focus();
            switch (key) {
                case RotateClockwiseMenuKey:
                    if (IsDocumentLoaded) {
                        if (InnerControl is DevExpress.XtraPdfViewer.PdfViewer) RotatePdf(90);
                        else {
                            RotatePic(RotateFlipType.Rotate90FlipNone);
                            // Enabled directly here as well as through EnableMenuItems.
                            MenuItem.get_Item(SaveMenuKey).Enabled = true;
                        }
                    }
                    break;
                case RotateCounterClockwiseMenuKey:
                    if (IsDocumentLoaded) {
                        if (InnerControl is DevExpress.XtraPdfViewer.PdfViewer) RotatePdf(270);
                        else {
                            RotatePic(RotateFlipType.Rotate270FlipNone);
                            MenuItem.get_Item(SaveMenuKey).Enabled = true;
                        }
                    }
                    break;

                case ZoomInMenuKey:
                    if (IsDocumentLoaded) {
                        if (InnerControl is DevExpress.XtraPdfViewer.PdfViewer)
                            ZoomPdf(1.25F);
                        else {
                            // For example, 100 becomes 125, and zoom out divides 125 by 1.25 to
                            // return to 100; Convert.ToInt32 rounds to the nearest even number, so
                            // odd steps can drift.
                            m_PictureViewer.Properties.ZoomPercent = Convert.ToInt32(m_PictureViewer.Properties.ZoomPercent * 1.25);
                        }
                    }
                    break;
                case ZoomOutMenuKey:
                    if (IsDocumentLoaded) {
                        if (InnerControl is DevExpress.XtraPdfViewer.PdfViewer)
                            ZoomPdf(0.8F);
                        else {
                            m_PictureViewer.Properties.ZoomPercent = Convert.ToInt32(m_PictureViewer.Properties.ZoomPercent / 1.25);
                        }
                    }
                    break;
                case SaveMenuKey:
                    // Raised only for images that have a subscriber; the handler gets the
                    // zero-based page index.
                    if (IsDocumentLoaded && !(InnerControl is DevExpress.XtraPdfViewer.PdfViewer) && SaveImage != null) {
                        SaveImage(this, new SaveImageEventArgs(m_FrameIndex));
                    }
                    break;
                case NavigateNextPageMenuKey:
                    // Bounds are not checked here, because the menu state keeps the index within 0
                    // to m_Frames-1. Menu items update before the frame changes.
                    m_FrameIndex++;
                    EnableMenuItems();
                    LoadImageFrame();
                    break;
                case NavigatePreviousPageMenuKey:
                    m_FrameIndex--;
                    EnableMenuItems();
                    LoadImageFrame();
                    break;
            }
        }
        public void LoadImageFrame() {
            // Does nothing when no image is loaded; any frame-selection exception goes to the
            // caller.
            if (m_PictureViewer.Image == null) return;
            try {
                m_PictureViewer.Image.SelectActiveFrame(FrameDimension.Page, m_FrameIndex);
            } catch (Exception ex) {
                throw ex;
            }
        }

        /// <summary>
        /// Returns false, so the caption is not drawn automatically.
        /// </summary>
        public bool AutoDrawCaption { get { return false; } }
        public string CaptionKey { get { return m_CaptionKey; } set { m_CaptionKey = value; } }
        int m_CaptionWidth = 1;
        public int CaptionWidth {
            get {
                return m_CaptionWidth;
            }
            // A width change resizes and redraws the control at once.
            set {
                m_CaptionWidth = value;
                ResizeControl();
                Refresh();
            }
        }
        private string m_CurrentCaption;
        public string CurrentCaption {
            get {
                return m_CurrentCaption;
            }
            set {
                m_CurrentCaption = value;
                Refresh();
            }
        }
        /// <summary>
        /// Reads the fields in the order OnGetLayoutStream writes them. Any read error is ignored,
        /// and fields read before it keep their new values.
        /// </summary>
        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader) {
            try {
                var i = Reader.ReadInt32();
                m_CaptionKey = Reader.ReadString();
                m_CaptionWidth = Reader.ReadInt32();
                var showAttachments = Reader.ReadBoolean();
            }
            catch { }
        }
        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer) {
            // Writes a format number of 1, the caption key (null is written as empty), the width
            // and a true flag.
            Writer.Write(1);
            Writer.Write(m_CaptionKey != null ? m_CaptionKey : "");
            Writer.Write(m_CaptionWidth);
            Writer.Write(true);
        }
        protected override void OnExportLayout(System.Xml.XmlTextWriter tw, ExportContext Context) {
            // Writes nothing without a context. Without a layout hint, the element gets a width of
            // 100%.
            if (Context == null) { return; }
            tw.WriteStartElement(this.GetType().ToString());
            this.WriteControlAttributes(tw, Context);
            if (this.LayoutHint == "") {
                tw.WriteAttributeString("Width", "100%");
            }
            tw.WriteEndElement();
        }
    }
    /// <summary>
    /// Carries the zero-based page that was shown when Save was clicked.
    /// </summary>
    public class SaveImageEventArgs : EventArgs {
        public SaveImageEventArgs(int currentFrame) {
            this.CurrentFrame = currentFrame;
        }
        public int CurrentFrame { get; set; }
    }


    //------------------Intellisense-----------------
    public class IntellisenseSuggestion {
        /// <summary>
        /// Joins SearchText and DisplayText with a tab.
        /// </summary>
        public override string ToString() {
            return SearchText + "\t" + DisplayText;
        }
        public string SearchText { get; set; }
        public string DisplayText { get; set; }
        public Int64 Id { get; set; }
        public Int64 Boid { get; set; }
    }
}
