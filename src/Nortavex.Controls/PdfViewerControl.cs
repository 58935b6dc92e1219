/*
 * Hosts a DevExpress PdfViewer inside the browser's wrapper control and offers rotation and zoom
 * through menu and toolbar items. LoadContent loads a file while keeping the current zoom, then
 * enables those items only if the viewer reports a document path. Zoom mode and factor are kept in
 * user settings under keys prefixed with the control's GUID: they are read on the first successful
 * layout pass and written when the host asks the control to save, and a failure in either step
 * removes every value under that prefix. Caption key and width travel through the binary layout
 * stream, and layout export writes one XML element.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using DevExpress.XtraPdfViewer;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Controls;

namespace Nortavex.Controls
{
    [System.ComponentModel.DesignerCategory("SpecializedControls")]
    public class PdfViewerControl : WindowsWrapperControl, ICaptionControl
    {
        /// <summary>
        /// Shared by all instances; verbose entries record each load path and error entries record
        /// failed loads.
        /// </summary>
        protected static TraceSource tsControls = new TraceSource("Client.Controls");

        /// <summary>
        /// These keys serve as menu keys and toolbar keys, and ZoomModeMenuKey is also part of the
        /// stored settings key.
        /// </summary>
        private const string ZoomInMenuKey = "ZoomIn";

        private const string ZoomOutMenuKey = "ZoomOut";

        private const string ZoomModeMenuKey = "ZoomMode";

        private const string ZoomModeActualSizeMenuKey = "ZoomModeActualSize";

        private const string ZoomModeFitToWidthMenuKey = "ZoomModeFitToWidth";

        private const string ZoomModePageLevelMenuKey = "ZoomModePageLevel";

        private const string RotateClockwiseMenuKey = "RotateClockwise";

        private const string RotateCounterClockwiseMenuKey = "RotateCounterClockwise";

        protected PdfViewer m_PdfViewer;

        private string m_CaptionKey;

        private int m_CaptionWidth = 1;

        private string m_CurrentCaption;

        private string m_FilePath;

        /// <summary>
        /// Set only after settings are read without error, so a failed read is retried on the next
        /// layout, then against the cleared settings.
        /// </summary>
        private bool _hasUserSettingsBeenLoaded;

        public PdfViewerControl(ControlContainer c) : base(c)
        {
            this.EditItemGUID = "9e61d255-5ccd-4b5e-88b0-d799cd172c36";
            this.ReadOnly = true;

            m_PdfViewer = new PdfViewer();
            // The navigation pane starts hidden; the viewer becomes the wrapper's inner control,
            // which OnMenuItemClick focuses.
            m_PdfViewer.NavigationPaneInitialVisibility = DevExpress.XtraPdfViewer.PdfNavigationPaneVisibility.Hidden;
            this.SetInnerControl(m_PdfViewer);
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // Runs on every layout pass, but LoadUserSettings returns at once after its first
            // successful run.
            this.LoadUserSettings();
        }

        protected override void OnSaveUserSettings()
        {
            SaveUserSettings();
        }

        #region User settings

        private void LoadUserSettings()
        {
            if(_hasUserSettingsBeenLoaded)
            {
                return;
            }

            try
            {
                if (this.UserSettings.KeyExists(GUID + ZoomModeMenuKey))
                {
                    // The stored integer is cast straight back to PdfZoomMode, mirroring the int
                    // written by SaveUserSettings.
                    this.m_PdfViewer.ZoomMode = (PdfZoomMode)this.UserSettings.GetInteger(GUID + ZoomModeMenuKey);
                }
                else
                {
                    // Without a stored mode the view uses FitToVisible, the same mode the
                    // page-level menu item selects.
                    this.m_PdfViewer.ZoomMode = PdfZoomMode.FitToVisible;
                }

                // A stored factor is applied only when the restored mode is Custom; for any other
                // mode the saved factor is ignored.
                if (this.UserSettings.KeyExists(GUID + "ZoomFactor") && m_PdfViewer.ZoomMode == PdfZoomMode.Custom)
                {
                    var zoomFactor = (float)this.UserSettings.GetDouble(GUID + "ZoomFactor");
                    m_PdfViewer.ZoomFactor = zoomFactor;
                }

                _hasUserSettingsBeenLoaded = true;
            }
            catch (Exception)
            {
                // Clears this control's stored values instead of rethrowing; the loaded flag stays
                // false.
                RestoreLayout();
            }
        }

        private void SaveUserSettings()
        {
            try
            {
                // Both values are written every time; the factor is widened to double here and
                // narrowed back to float on load.
                this.UserSettings.SetValue(GUID + ZoomModeMenuKey, (int)m_PdfViewer.ZoomMode);
                this.UserSettings.SetValue(GUID + "ZoomFactor", (double)m_PdfViewer.ZoomFactor);
                this.UserSettings.Write();
            }
            catch (Exception)
            {
                RestoreLayout();
            }
        }

        private void RestoreLayout()
        {
            try
            {
                // IgnoreRefresh is raised while the prefixed values are removed and reset in
                // finally even if the removal throws.
                this.IgnoreRefresh = true;
                this.UserSettings.RemoveAllValuesByPrefix(GUID);
            }
            finally
            {
                this.IgnoreRefresh = false;
            }
        }
        #endregion

        public void LoadContent(string path)
        {
            // The path is kept in a field so the parameterless overload and its trace messages use
            // it.
            m_FilePath = path;
            LoadContent();
        }

        private void LoadContent()
        {
            tsControls.TraceEvent(TraceEventType.Verbose, 0, $"Loading pdf document from the following location: {m_FilePath}");

            try
            {
                // Zoom is captured before loading and re-applied after, so a new document opens at
                // the previous zoom; the factor is restored only in Custom mode.
                PdfZoomMode prevZoomMode =  m_PdfViewer.ZoomMode;
                float currentZoomFactor = m_PdfViewer.ZoomFactor;

                m_PdfViewer.LoadDocument(m_FilePath);
                m_PdfViewer.ZoomMode = prevZoomMode;
                
                if (prevZoomMode == PdfZoomMode.Custom)
                {
                    m_PdfViewer.ZoomFactor = currentZoomFactor;
                }
            }
            catch (Exception ex)
            {
                // Errors are traced, not thrown, and EnableMenuItems still runs so the items match
                // whatever the viewer now holds.
                tsControls.TraceEvent(TraceEventType.Error, 1, string.Format("Failed to load pdf document from [{0}]: {1}", m_FilePath, ex));
            }

            this.EnableMenuItems();
        }


        private bool IsDocumentLoaded
        {
            get
            {
                // A document counts as loaded when the viewer reports a non-empty file path.
                return m_PdfViewer != null && !string.IsNullOrEmpty(this.m_PdfViewer.DocumentFilePath);
            }
        }

        protected override void OnDispose()
        {
            this.m_PdfViewer.Dispose();
            base.OnDispose();
        }

        protected override void OnConfigureMenuItems()
        {
            // Rotation and zoom entries are added at top level; the three zoom modes are added to
            // the Zoom item instead.
            this.MenuItem.Add(RotateClockwiseMenuKey, RotateClockwiseMenuKey, "redo", "");
            this.MenuItem.Add(RotateCounterClockwiseMenuKey, RotateCounterClockwiseMenuKey, "undo", "");

            this.MenuItem.Add(ZoomInMenuKey, ZoomInMenuKey, "zoom_plus", "");
            this.MenuItem.Add(ZoomOutMenuKey, ZoomOutMenuKey, "zoom_minus", "");

            OblaTec.BW2Browser.Tools.MenuItem zoomModeMenuItem = this.MenuItem.Add(ZoomModeMenuKey, "Zoom", "GenFind", "");
            zoomModeMenuItem.Add(ZoomModeActualSizeMenuKey, ZoomModeActualSizeMenuKey, "GenShowPageFull", "");
            zoomModeMenuItem.Add(ZoomModeFitToWidthMenuKey, "FitPageWidth", "GenShowPageWidth", "");
            zoomModeMenuItem.Add(ZoomModePageLevelMenuKey, "FitHolePage", "GenShowOnePage", "");
        }

        protected override void OnConfigureToolBar(OblaTec.BW2Browser.Controls.ToolBar tb)
        {
            // Items are inserted at positions 0, 1, 2 and on in list order; keys already on the
            // toolbar are skipped and do not advance the position.
            int index = 0;
            foreach (string menuKey in new string[] { RotateClockwiseMenuKey, RotateCounterClockwiseMenuKey, ZoomInMenuKey, ZoomOutMenuKey, ZoomModeMenuKey })
            {
                if (this.MenuItem.get_Item(menuKey) != null && !tb.get_Exists(menuKey))
                {
                    tb.Add(this.MenuItem.get_Item(menuKey), false, index);
                    ++index;
                }
            }

            this.EnableMenuItems();
        }

        private void EnableMenuItems()
        {
            // Read once so every listed item gets the same state; the three zoom-mode children are
            // not in the list.
            bool isDocumentLoaded = IsDocumentLoaded;
            foreach (string menuKey in new string[] { RotateClockwiseMenuKey, RotateCounterClockwiseMenuKey, ZoomInMenuKey, ZoomOutMenuKey, ZoomModeMenuKey })
            {
                if (this.MenuItem.get_Item(menuKey) != null)
                {
                    this.MenuItem.get_Item(menuKey).Enabled = isDocumentLoaded;
                }
            }
        }

        protected override void OnMenuItemClick(string key, MouseButtons button)
        {
            // Focus moves to the viewer first, whatever the key.
            this.InnerControl.Focus();
            // Each case re-checks IsDocumentLoaded, so a click with no document shown changes
            // nothing.
            switch (key)
            {
                case RotateClockwiseMenuKey:
                    if (IsDocumentLoaded)
                    {
                        // Angles accumulate in 90-degree steps; two clockwise clicks from 0 give
                        // 180.
                        m_PdfViewer.RotationAngle += 90;
                    }
                    break;
                case RotateCounterClockwiseMenuKey:
                    if (IsDocumentLoaded)
                    {
                        m_PdfViewer.RotationAngle -= 90;
                    }
                    break;
                case ZoomInMenuKey:
                    if (IsDocumentLoaded)
                    {
                        // Each step scales by 1.25: from 1.0, zoom in gives 1.25 then 1.5625, and
                        // zoom out divides by the same factor, stepping back through 1.25 to 1.0.
                        m_PdfViewer.ZoomFactor *= 1.25f;
                    }
                    break;
                case ZoomOutMenuKey:
                    if (IsDocumentLoaded)
                    {
                        m_PdfViewer.ZoomFactor /= 1.25f;
                    }
                    break;
                case ZoomModeActualSizeMenuKey:
                    if (IsDocumentLoaded)
                    {
                        m_PdfViewer.ZoomMode = PdfZoomMode.ActualSize;
                    }
                    break;
                case ZoomModeFitToWidthMenuKey:
                    if (IsDocumentLoaded)
                    {
                        m_PdfViewer.ZoomMode = PdfZoomMode.FitToWidth;
                    }
                    break;
                case ZoomModePageLevelMenuKey:
                    if (IsDocumentLoaded)
                    {
                        // Page-level maps to FitToVisible, the default used when no mode is
                        // stored.
                        m_PdfViewer.ZoomMode = PdfZoomMode.FitToVisible;
                    }
                    break;
            }
        }

        public bool AutoDrawCaption
        {
            get
            {
                return false;
            }
        }

        public string CaptionKey { get { return this.m_CaptionKey; } set { this.m_CaptionKey = value; } }

        public int CaptionWidth
        {
            get
            {
                return this.m_CaptionWidth;
            }
            set
            {
                this.m_CaptionWidth = value;
                // Changing the width resizes and repaints the control, whereas CaptionKey only
                // stores its value.
                this.ResizeControl();
                this.Refresh();
            }
        }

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

        protected override void OnSetLayoutStream(ref BinaryReader Reader)
        {
            // Reads an int, the caption key, the caption width and a bool, keeping only key and
            // width; any read error is swallowed, and fields read before it keep their new values.
            try
            {
                Reader.ReadInt32();
                this.m_CaptionKey = Reader.ReadString();
                this.m_CaptionWidth = Reader.ReadInt32();
                Reader.ReadBoolean();
            }
            catch
            {
            }
        }

        protected override void OnGetLayoutStream(ref BinaryWriter Writer)
        {
            // Writes 1, the caption key (empty when null), the width and true, in the order
            // OnSetLayoutStream reads back.
            Writer.Write(1);
            Writer.Write(this.m_CaptionKey ?? "");
            Writer.Write(this.m_CaptionWidth);
            Writer.Write(true);
        }

        protected override void OnExportLayout(XmlTextWriter tw, ExportContext Context)
        {
            // Nothing is written without an export context.
            if (Context == null)
            {
                return;
            }
            // The element is named by the control's full type name.
            tw.WriteStartElement(this.GetType().ToString());
            this.WriteControlAttributes(tw, Context);
            // With no layout hint the exported control is given a width of 100%.
            if (this.LayoutHint == "")
            {
                tw.WriteAttributeString("Width", "100%");
            }
            tw.WriteEndElement();
        }
    }
}
