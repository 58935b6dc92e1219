namespace Nortavex.Controls
{
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using System.Xml;
    using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
    using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;

    /// <summary>
    /// Represents html editor component.
    /// </summary>
    /// <remarks>The html editor will dispay html content, according to the property, that it is bound to,
    /// in the actual data structure. When you make changes to the content via this component, the property
    /// will be updated and also saved to database.</remarks>
    [DesignerCategory("HTMLControls")]
    public class HTMLViewerControl : WindowsWrapperControl, IPropertyControl, ICaptionControl, IHTMLViewerWrapper
    {
        /// <summary>
        /// Specifies whether the html viewer shall always use proper temporary directory for showing html content
        /// in the text viewer, or whether it shall use direct data loading whenever possible
        /// </summary>
        private readonly bool AlwaysLoadHtmlToViewerViaTemporaryFiles = false;

        /// <summary>
        /// holds the source for client control tracing
        /// </summary>
        protected static TraceSource tsControls = new TraceSource("Client.Controls");

        /// <summary>
        /// holds the source for client control text editors tracing
        /// </summary>
        protected static TraceSource tsTextEditors = new TraceSource("Client.Controls.TextEditors");

        /// <summary>
        /// encapsulates the reference to the inner control which actually displays
        /// all content in this html viewer component
        /// </summary>
        protected HTMLViewerBase m_HtmlViewer;

        /// <summary>
        /// length of caption area in percentage or pixels
        /// </summary>
        private int m_CaptionWidth = 1;

        /// <summary>
        /// caption key is propery's name. If caption key is set, then caption shall
        /// be devided from the control, and drawn seperately by the embedding panel,
        /// or by value caption property
        /// </summary>
        private string m_CaptionKey = "";

        /// <summary>
        /// while caption key is not supplied, then this property defines the
        /// caption to be displayed. Unlike caption key, one can state here
        /// the caption to be displayed directly, without demanding
        /// to search it in the text manager.
        /// </summary>
        private string m_CurrentCaption = "";

        /// <summary>
        /// the property we refer to. It is either described by PropertyName, or
        /// it is given as the value, carried by AttachedProperty object. If both objects
        /// are given the AttachedProperty shall have higher priority during runtime.
        /// </summary>
        private BusinessProperty m_Prop;

        /// <summary>
        /// name of the property we refer to. This property may also be set
        /// in layout editor design-time.
        /// </summary>
        private string m_PropName;

        // file version of binary stream reader and writer
        private int m_FileVersion;
        private string m_TempPath = "";
        private string m_TempFileName = "";
        private string m_CurContentPath = "";
        /// <summary>
        /// the help menu (context menu respectively)
        /// </summary>
        private Nortavex.Controls.TextEditor.ContextMenuManager m_ContextMenu;
        /// <summary>
        /// Gets the path of temporary content directory where the current html content is
        /// stored to (in order to resolve relative paths).
        /// </summary>
        public string CurrentContentPath
        {
            get { return m_CurContentPath; }
        }

        /// <summary>
        /// Gets the html content of this component.
        /// </summary>
        public string Html
        {
            get
            {
                return this.m_HtmlViewer.DocumentText;
            }
        }
        /// <summary>
        /// Gets the underlying html document as object model, so that one can use xml capabilities to retrieve the desired information out of this document.
        /// </summary>
        public HtmlDocument Document
        {
            get
            {
                return this.m_HtmlViewer.Document;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Nortavex.Controls.HTMLViewerControl"/> class.
        /// </summary>
        /// <param name="c">The control container.</param>
        public HTMLViewerControl(ControlContainer c)
            : base(c)
        {
            this.EditItemGUID = "3f2de2e7-e04c-4682-a87b-de42d4f22caa";

            // Each control instance owns its own GUID folder below DataPath\Temp\Edit. Every
            // content folder is created inside it, so OnDispose can remove all of them at once.
            this.m_TempPath = Path.Combine(
                                    this.Application.DataPath, "Temp\\Edit\\" + Guid.NewGuid().ToString());
            this.m_TempFileName = "index.html";

            // ReadOnly is set before the inner viewer is created, so the viewer is built for a
            // read-only control.
            this.ReadOnly = true;

            this.m_HtmlViewer = new HTMLViewerBase(this, this.Container.BusinessItem);
            this.m_HtmlViewer.BindDefaultHandlers();
            this.m_HtmlViewer.DocumentCompleted
                += new WebBrowserDocumentCompletedEventHandler(this.OnDocumentCompleted);
            SetInnerControl(this.m_HtmlViewer);

            this.InitContextMenu();
        }

        /// <summary>
        /// loads current html content to the control, by using the data received by property name
        /// </summary>
        private void LoadContent()
        {
            if (this.m_Prop != null)
            {
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading html viewer content from property {0} ...", this.PropertyName);

                try
                {
                    // The previous content folder is remembered before m_CurContentPath is
                    // replaced, and it is deleted only after the new document has been handed to
                    // the viewer. This way the viewer never points at a folder that has already
                    // been removed.
                    string oldTempPath = this.m_CurContentPath;

                    // get the property content
                    string content = (string)this.m_Prop.Value;
                    
                    // extract the embedded images from the source html code
                    Dictionary<string, byte[]> images = null;
                    IRichContentItem item = this.Container.BusinessItem as IRichContentItem;
                    if (item != null)
                    {
                        images = item.GetEmbeddedImages(this.m_PropName);
                    }
                    if (images == null)
                    {
                        images = new Dictionary<string, byte[]>();
                    }
                    // The dictionary passed here is never null, since an empty one is created
                    // above when the item supplies none or is not an IRichContentItem.
                    content = OblaTec.BW2Browser.Tools.HtmlHelper.ExtractEmbeddedImages(content, images);

                    // Scripts are removed after the images have been extracted, and the result is
                    // what gets written or loaded.
                    content = FormattedTextConverter.DeleteJavaScript(content);

                    // Content with images is written to disk and loaded from a file, because the
                    // image references are made to point at files under imagesPath. Without
                    // images, and with the flag off, the html string is loaded directly and no
                    // folder is created.
                    if ((images != null && images.Count > 0) || AlwaysLoadHtmlToViewerViaTemporaryFiles)
                    {
                        // Every load gets a fresh GUID subfolder under m_TempPath instead of
                        // overwriting the last one. The files of the document still on screen stay
                        // untouched while the new set is written.
                        this.m_CurContentPath = Path.Combine(this.m_TempPath, Guid.NewGuid().ToString());
                        string imagesPath = Path.Combine(this.m_CurContentPath, "Temp_files");
                        if (!Directory.Exists(this.m_CurContentPath))
                        {
                            Directory.CreateDirectory(this.m_CurContentPath);
                        }

                        string tempFilePath;
                        if (images != null && images.Count > 0)
                        {
                            // The image paths are rewritten before the html is saved, so the
                            // written index.html already refers to the Temp_files folder that the
                            // loop below fills.
                            content = OblaTec.BW2Browser.Tools.HtmlHelper.PatchEmbeddedImageBasePath(content, imagesPath);

                            foreach (var kv in images)
                            {
                                // Path.GetFileName drops any directory part of the image key, so
                                // all images land flat in Temp_files. Two keys with the same file
                                // name end up as a single file, and the last one written wins.
                                string imageCreationFileName = Path.Combine(imagesPath, Path.GetFileName(kv.Key));
                                if (!Directory.Exists(Path.GetDirectoryName(imageCreationFileName)))
                                {
                                    Directory.CreateDirectory(Path.GetDirectoryName(imageCreationFileName));
                                }

                                using (FileStream fs = new FileStream(imageCreationFileName, FileMode.Create, FileAccess.Write))
                                {
                                    fs.Write(kv.Value, 0, kv.Value.Length);
                                    fs.Close();
                                }
                            }
                        }

                        tempFilePath = Path.Combine(this.m_CurContentPath, this.m_TempFileName);
                        // StreamWriter with Encoding.UTF8 writes a byte order mark at the start of
                        // the file, which lets the viewer detect the encoding of index.html.
                        using (StreamWriter wr = new StreamWriter(new FileStream(tempFilePath, FileMode.Create), Encoding.UTF8))
                        {
                            wr.Write(content);
                            wr.Close();
                        }

                        this.m_HtmlViewer.LoadDocument(tempFilePath);
                    }
                    else
                    {
                        // When the html is loaded directly, CurrentContentPath becomes null rather
                        // than "", so callers resolving relative paths must handle null.
                        this.m_CurContentPath = null;
                        this.m_HtmlViewer.LoadHtml(content);
                    }

                    // IsNullOrEmpty covers both the initial "" and the null left behind by a
                    // direct load, so nothing is deleted on the first load or after a direct one.
                    if (!string.IsNullOrEmpty(oldTempPath) && Directory.Exists(oldTempPath))
                    {
                        Utils.ClearDir(oldTempPath, true);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure is only traced. The viewer keeps whatever it showed before, and
                    // a partly written content folder may stay on disk until the control is
                    // disposed.
                    tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to load content: {0}", ex.Message);
                }
            }
        }

        /// <summary>
        /// deletes the temporary path and its content
        /// </summary>
        /// <param name="deletePath">if set to <c>true</c> then the path will be removed completely</param>
        private void ClearTempPath(bool deletePath)
        {
            Utils.ClearDir(this.m_TempPath, deletePath);
        }
        /// <summary>
        /// controls have been resized. We must adjust the child-controls
        /// </summary>
        private void ResizeRuntime()
        {
            // when we are fully appeared
            if (this.PositionInContainer.Y > 0)
            {
                // resize the control
                Rectangle rect = this.m_HtmlViewer.Bounds;

                // The viewer is stretched to the bottom of the container. For example, a container
                // height of 400 with Y at 120 gives 280. Heights of 30 or less are ignored and the
                // old bounds are kept, and nothing is resized while Y is 0 or less.
                int Height = this.Container.Height - this.PositionInContainer.Y;
                if (Height > 30)
                {
                    rect.Height = Height;
                    this.m_HtmlViewer.SetBounds(rect.X, rect.Y, rect.Width, rect.Height);
                }
            }            
        }

        /// <summary>
        /// contents of the property has been changed. We must reload
        /// or text inside the control.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="OldValue">The old value.</param>
        protected virtual void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Reloading html editor content has been triggered by OnProperyChange event");
            this.LoadContent();
        }
        
        /// <summary>
        /// When the document state is set to DocumentState.Completed, this event is raised.
        /// </summary>
        public event EventHandler<EventArgs> DocumentCompleted;
        private void OnDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // CompareExchange with null for both values only reads the delegate field into a
            // local. A handler removed between the null check and the call therefore cannot cause
            // a NullReferenceException.
            EventHandler<EventArgs> ev = Interlocked.CompareExchange(ref DocumentCompleted, null, null);
            if (ev != null)
            {
                ev(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises the dispose event. Don`t forget to call this inherited method
        /// inside your code. Unsubscribes all events fired by this component. After this event
        /// the this control is not usable anymore, and shall not be rendered inside the client app.
        /// </summary>
        protected override void OnDispose()
        {
            if (this.m_Prop != null)
            {
                // Removing a newly created delegate works because delegates compare equal by
                // target and method.
                this.m_Prop.Changed -= new BusinessProperty.ChangedEventHandler(this.OnPropertyChanged);
            }

            this.m_HtmlViewer.DocumentCompleted -= new WebBrowserDocumentCompletedEventHandler(this.OnDocumentCompleted);
            // The handler is removed before the viewer is disposed, so no completion event reaches
            // this control afterwards.
            this.m_HtmlViewer.Dispose();
            // The temp folder is cleared only after the viewer is disposed, so the viewer no
            // longer holds the files open. The true argument removes the folder itself as well.
            this.ClearTempPath(true);
            base.OnDispose();
        }
        /// <summary>
        /// container has been resized. Call the base class event, and
        /// then let the inner control resize by its own logic.
        /// </summary>
        protected override void OnContainerResize()
        {
            base.OnContainerResize();
            this.ResizeRuntime();
        }

        /// <summary>
        /// the size of this control has been automatically changed. Let the inner control
        /// resize by its own logic.
        /// </summary>
        /// <param name="Position">The position.</param>
        /// <param name="Size">The size.</param>
        protected override void OnResize(ref Point Position, ref Size Size)
        {
            base.OnResize(ref Position, ref Size);
            this.ResizeRuntime();
        }
        /// <summary>
        /// control has been moved. Let the inner control resize by its own logic.
        /// </summary>
        /// <param name="Position">The position.</param>
        /// <param name="Size">The size.</param>
        protected override void OnMove(ref Point Position, ref Size Size)
        {
            base.OnMove(ref Position, ref Size);
            this.ResizeRuntime();
        }

        #region IContextMenuModifier

        /// <summary>
        /// occurs once as the context menu is required to be shown.
        /// By default you should place, if needed, here
        /// the basic members into the context menu.
        /// </summary>
        protected override void OnConfigureMenuItems()
        {
            base.MenuItem.Add("Print", "Print", "print", "");
            base.MenuItem.Add("Clipboard_Copy", "Clipboard_Copy", "copy", "");
        }
        /// <summary>
        /// occurs as toolbar is available and must be modified by derived class
        /// </summary>
        /// <param name="tb"></param>
        protected override void OnConfigureToolBar(ToolBar tb)
        {
            /// we need to adjust the behaviour for already existing button in the toolbar
            if (tb.get_Exists(MenuItem.get_Item("Clipboard_Copy").Key) == true)
            {
                // An existing copy button is removed first, so the add below never produces a
                // duplicate and always places it at index 0.
                tb.Remove(MenuItem.get_Item("Clipboard_Copy"));
            }

            tb.Add(MenuItem.get_Item("Clipboard_Copy"), false, 0);
        }
        /// <summary>
        /// occurs once as the menu item was really clicked
        /// </summary>
        /// <param name="key">userkey of the menuitem</param>
        /// <param name="button">ID of the mouse button that was used to click</param>
        protected override void OnMenuItemClick(string key, MouseButtons button)
        {
            // Focus moves to the inner viewer first, so print and copy act on its current document
            // and selection.
            base.InnerControl.Focus();

            switch (key)
            {
                case "Print":
                    this.PrintCommand();
                    break;

                case "Clipboard_Copy":
                    this.CopyCommand(true);
                    break;
            }
        }

        /// <summary>
        /// Executes the print command for the component.
        /// </summary>
        public void PrintCommand()
        {
            // With no subscriber, this call does nothing.
            if (this.OnPrint != null)
            {
                this.OnPrint(this, new EventArgs());
            }
        }

        /// <summary>
        /// when PrintCommand is invoked, this event is raised.
        /// When the event is not binded, the default event handler will be executed.
        /// </summary>
        public event EventHandler<EventArgs> OnPrint;

        public class CopyEventArgs : EventArgs
        {
            public bool CopyAll
            {
                get;
                private set;
            }

            public CopyEventArgs()
                : this(false)
            {
            }
            
            public CopyEventArgs(bool copyAll)
                : base()
            {
                CopyAll = copyAll;
            }
        }

        /// <summary>
        /// Executes the copy command for the component. 
        /// </summary>
        public void CopyCommand(bool copyAll)
        {
            // With no subscriber, this call does nothing. The menu copy always passes true for
            // CopyAll.
            if (OnCopy != null)
            {
                OnCopy(this, new CopyEventArgs(copyAll));
            }
        }

        /// <summary>
        /// when CopyCommand is invoked, this event is raised.
        /// When the event is not binded, the default event handler will be executed.
        /// </summary>
        public event EventHandler<CopyEventArgs> OnCopy;

        /// <summary>
        /// Initializes the context menu of this component.
        /// </summary>
        protected void InitContextMenu()
        {
            this.m_ContextMenu = new Nortavex.Controls.TextEditor.ContextMenuManager(this.MenuItem);
        }

        /// <summary>
        /// Adds the context menu item.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="caption">The caption.</param>
        /// <param name="tooltip">The tooltip.</param>
        /// <param name="pictureID">The picture ID.</param>
        /// <param name="onClick">The on click.</param>
        public MenuItem AddContextMenuItem(string key, string caption, string tooltip, string pictureID, MenuItem.OnClickEventHandler onClick)
        {
            MenuItem item = this.m_ContextMenu.AddMenuItem(key, caption, tooltip, pictureID);
            // onClick may be null, in which case the item is added without a handler.
            if (onClick != null)
                item.OnClick += onClick;

            return item;
        }
        /// <summary>
        /// Shows the context menu.
        /// </summary>
        /// <param name="pos">The position.</param>
        public void ShowContextMenu(Point pos)
        {
            this.m_ContextMenu.ShowContextMenu(pos);
        }
        /// <summary>
        /// Clears the context menu.
        /// </summary>
        public void ClearContextMenu()
        {
            this.m_ContextMenu.ClearContextMenu();
        }
        /// <summary>
        /// Handles the OnContextMenuItemClick event.
        /// </summary>
        /// <param name="sender">The menu item that has been clicked.</param>
        /// <param name="Button">The mouse button.</param>
        protected virtual void OnContextMenuItemClick(MenuItem sender, MouseButtons Button)
        {
            switch (sender.Key)
            {
                case "saveImage":
                    this.m_HtmlViewer.SaveImage();
                    break;

                case "copyToClipboard":
                    this.m_HtmlViewer.CopyDataToClipboard();
                    break;
            }
        }
        #endregion

        #region Actions

        /// <summary>
        /// Prints the content of this instance.
        /// </summary>
        public void Print()
        {
            this.m_HtmlViewer.ShowPrintPreviewDialog();
        }

        /// <summary>
        /// Copies the selected content to clipboard. If there is not selection, the whole content is copied.
        /// </summary>
        public void Copy()
        {
            this.m_HtmlViewer.Copy();
        }

        /// <summary>
        /// Copies the selected content to clipboard and returns the selected html string.
        /// </summary>
        /// <returns>The selected content copied to clipboard as html string.</returns>
        public string CopySelected()
        {
            return this.m_HtmlViewer.CopySelected();
        }
        #endregion

        #region IPropertyControl
        /// <summary>
        /// Controlled property: always empty
        /// </summary>
        /// <remarks>
        /// do not use this property. It is given only for the sake
        /// of compatibility with default BW2Controls.
        /// </remarks>
        public string ConfiguredPropertyName
        {
            get
            {
                // This always returns an empty string, whatever PropertyName holds.
                return "";
            }
        }
        /// <summary>
        /// gets / sets the respective source property we
        /// shall draw in the clients tab
        /// </summary>
        /// <value>The name of the property.</value>
        public string PropertyName
        {
            get
            {
                return this.m_PropName;
            }

            set
            {
                // Setting the same name again does nothing, so no second subscription is made and
                // no reload happens.
                if (this.m_PropName != value)
                {
                    if (this.m_Prop != null)
                    {
                        this.m_Prop.Changed -= new BusinessProperty.ChangedEventHandler(this.OnPropertyChanged);
                    }

                    this.m_PropName = value;

                    // If the name is empty or the item has no such property, m_Prop becomes null
                    // and LoadContent shows nothing until a valid name is set.
                    if ((!string.IsNullOrEmpty(this.m_PropName)) && this.Container.BusinessItem.Properties.Exists(this.m_PropName))
                    {
                        tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Html viewer property name has been set to [{0}]. Assigning property ...",
                            this.m_PropName);

                        this.m_Prop = this.Container.BusinessItem.Properties[this.m_PropName];
                        this.m_Prop.Changed += new BusinessProperty.ChangedEventHandler(this.OnPropertyChanged);
                        // this property may only be setted in layout editor. In this case we do not need
                        // to reload the content (no appearing event will rise)
                        if (this.m_HtmlViewer.Visible == true)
                        {
                            tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading html viewer content has been triggered by setting property name");
                            this.LoadContent();
                        }
                    }
                    else
                    {
                        this.m_Prop = null;
                    }
                }
            }
        }
        #endregion
        #region ICaptionControl

        /// <summary>
        /// Gets a value indicating whether this control draws its own caption in draw method.
        /// If set, then embedding panel needs not to provide space for the caption, which
        /// is automatically intergrated into this component.
        /// </summary>
        /// <value><c>true</c> if [automatic draw caption]; otherwise, <c>false</c>.</value>
        public bool AutoDrawCaption
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// gets / sets the caption key of the control. The caption key itself defined one row
        /// of the language manager
        /// </summary>
        /// <value>The caption key.</value>
        public string CaptionKey
        {
            get { return this.m_CaptionKey; }
            set { this.m_CaptionKey = value; }
        }
        /// <summary>
        /// gets / sets the width of the control's caption in pixels or percent
        /// </summary>
        /// <value>The width of the caption.</value>
        public int CaptionWidth
        {
            get
            {
                return this.m_CaptionWidth;
            }

            set
            {
                this.m_CaptionWidth = value;
                this.ResizeControl();
                this.Refresh();
            }
        }
        /// <summary>
        /// gets / sets caption of the control. A caption would be searched first
        /// in the text manager with caption key. If such a caption could not be found,
        /// the property shall be changed only by code. 
        /// </summary>
        /// <value>The current caption.</value>
        public string CurrentCaption
        {
            get
            {
                return this.m_CurrentCaption;
            }

            set
            {
                this.m_CurrentCaption = value;
                this.Refresh();
            }
        }

        #endregion

        /// <summary>
        /// Control has been activated. It is visible now and will receive focus.
        /// </summary>
        /// <param name="firsttime">firsttime appearing activity from container</param>
        protected override void OnAppear(bool firsttime)
        {
            base.OnAppear(firsttime);

            // The viewer is shown and loaded only on the first appearance. Later changes arrive
            // through the property Changed event.
            if (firsttime == true)
            {
                this.m_HtmlViewer.Visible = true;
                this.LoadContent();
                this.ResizeRuntime();
            }
        }

        /// <summary>
        /// control shall read his property from binary stream
        /// </summary>
        /// <param name="Reader"></param>
        protected override void OnSetLayoutStream(ref BinaryReader Reader)
        {
            try
            {
                // The read order must match the write order in OnGetLayoutStream: version, caption
                // key, caption width, property name. A short or broken stream is swallowed
                // silently, and fields not yet read keep their previous values.
                this.m_FileVersion = Reader.ReadInt32();
                this.m_CaptionKey = Reader.ReadString();
                this.m_CaptionWidth = Reader.ReadInt32();
                // Assigning through PropertyName rather than the field also subscribes to the
                // property and can load the content.
                this.PropertyName = Reader.ReadString();
            }
            catch
            {
            }
        }
        /// <summary>
        /// control shall write his properties to the binary stream
        /// from which can be read during appearance of control
        /// </summary>
        /// <param name="Writer">The binary Writer.</param>
        protected override void OnGetLayoutStream(ref BinaryWriter Writer)
        {
            // The layout format version is always written as 1.
            Writer.Write(1);
            // BinaryWriter.Write(string) throws on null, so null fields are written as "".
            Writer.Write(this.m_CaptionKey ?? "");
            Writer.Write(this.m_CaptionWidth);
            Writer.Write(this.m_PropName ?? "");
        }

        /// <summary>
        /// we need to supply the export of textfield for layout export
        /// </summary>
        /// <param name="tw">The tw.</param>
        /// <param name="Context">The context.</param>
        protected override void OnExportLayout(XmlTextWriter tw, ExportContext Context)
        {
            if (Context == null)
                return;

            // The element name is the full type name of the runtime class, so derived controls
            // export under their own name.
            tw.WriteStartElement(this.GetType().ToString());
            this.WriteControlAttributes(tw, Context);

            if (ReadOnly == true)
            {
                tw.WriteAttributeString("ReadOnly", "1");
            }
            // A width of 100% is written only when no layout hint is set.
            if (this.LayoutHint == "")
            {
                tw.WriteAttributeString("Width", "100%");
            }

            tw.WriteEndElement();
        }
    }
}
