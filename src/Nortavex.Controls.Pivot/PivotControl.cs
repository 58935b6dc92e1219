/*
 * Hosts a pivot grid inside a container control and connects it to a toolbar, a filter toolbar,
 * saved preset views, an optional OLAP cube and the database. Layout and refresh run in order:
 * user settings are loaded once, listeners may replace the SQL statement, the cube is initialized,
 * the toolbar is rebuilt, and data is loaded for the current dimensions, measures and filter SQL.
 * Filter changes rebuild the filter SQL and reload. Grid drilldown and export requests are routed
 * back here. Grid state, the selected view and filter-toolbar visibility are kept in per-control
 * user settings under keys prefixed with GUID; designer settings go through the layout stream.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using MouseButtons = System.Windows.Forms.MouseButtons;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using static OblaTec.BW2Browser.Forms.RoleProtector;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls.Pivot.Helpers;
// (no part holds Nortavex.Controls.Pivot.Providers or Nortavex.Shared.Domain; nothing of them is used here)
// using Nortavex.Controls.Pivot.Providers;
using Nortavex.Controls.Pivot.PivotGrid;
// using Nortavex.Shared.Domain;

namespace Nortavex.Controls.Pivot
{
    public class PivotControl : Control, IFilterable
    {
        /// <summary>
        /// Menu and toolbar keys; the refresh-caption key names both the toolbar label and any menu
        /// entry that TryAddCubeRefresh removes.
        /// </summary>
        private const string EXCEL_EXPORT_MENY_KEY = "ExcelExport";
        private const string OLAD_REFRESH_CAPTION_MENU_KEY = "OLAPLastRefreshCaption";
        private const string REFRESH_MENU_KEY = "Refresh";
        private const string EXPORTDATA_FROM_PIVOT_MENU_KEY = "ExportDataFromPivot_";
        /// <summary>
        /// Two minutes, applied in GetTable as both the command timeout and the script timeout.
        /// </summary>
        private const int DbTimeoutMilliseconds = 120000;
        private readonly Portal _portal;
        private CubeProvider _cubeProvider;
        /// <summary>
        /// WHERE fragment from the filter toolbar, or empty when no filter is selected; passed to
        /// every data load and drilldown.
        /// </summary>
        private string _filterSql;
        /// <summary>
        /// Set only after a successful LoadUserSettings, so a failed load is retried on the next
        /// layout.
        /// </summary>
        private bool _hasUserSettingsBeenLoaded;
        private PivotGridControlManager _pivotGridControlManager;
        private Views _presetView;
        /// <summary>
        /// Source query; listeners of OnRefreshingData may replace it, and InitCube replaces it
        /// with the cube provider's result.
        /// </summary>
        private string _sqlStatement;
        private ToolBar _toolBar;
        /// <summary>
        /// Designer-level grid XML and tab flag, persisted through the layout stream and the edit
        /// properties.
        /// </summary>
        private string _xmlSettings;
        private bool _containerHasTabs;

        public FilterToolbar FilterToolbar { get; private set; }


        public bool ToolbarVisible
        {
            get
            {
                return _toolBar.Visible;
            }
            set
            {
                _toolBar.Visible = value;
            }
        }

        /// <summary>
        /// Asks the container for filter keys through an event; returns null when no handler marks
        /// the event handled.
        /// </summary>
        public string FilterKeys()
        {
            var filterEvent = new OnFilterKeys();
            Container.RaiseControlEvent(this, filterEvent);
            if (filterEvent.Handled)
            {
                return filterEvent.FilterKeys;
            }
            return null;
        }

        public string FilterWizardConfigurationKey()
        {
            var filterEvent = new OnFilterWizardKey();
            Container.RaiseControlEvent(this, filterEvent);
            if (filterEvent.Handled)
            {
                return filterEvent.FilterWizardKey;
            }
            return null;
        }

        public string IDColumn()
        {
            var filterEvent = new OnFilterIDColumn();
            Container.RaiseControlEvent(this, filterEvent);
            if (filterEvent.Handled)
            {
                return filterEvent.FilterIDColumn;
            }
            return null;
        }

        /// <summary>
        /// When no handler answers, only the empty key counts as matching, so "" gives true and "A"
        /// gives false.
        /// </summary>
        public bool IsMatching(string key)
        {
            var filterEvent = new OnFilterMatching {Key = key};
            Container.RaiseControlEvent(this, filterEvent);
            if (filterEvent.Handled)
            {
                return filterEvent.IsFilterMatching;
            }
            return key == string.Empty;
        }

        /// <summary>
        /// Rebuilds the toolbar from scratch; cell 0 and the menu are cleared first so repeated
        /// calls from OnAppear and OnLayout don't add entries twice. Any exception is logged and
        /// swallowed, leaving a partly built toolbar.
        /// </summary>
        internal void ConfigureToolbar()
        {
            try
            {
                _toolBar.get_Cell(0).Clear();
                MenuItem menuItem = MenuItem;
                menuItem.Clear();
                // Both items are registered in the menu, but only the export item is always placed
                // on the toolbar; the refresh item is added only when a cube exists.
                menuItem.Add(EXCEL_EXPORT_MENY_KEY, "GridExcelExport", EXCEL_EXPORT_MENY_KEY, "TTTGridExcelExport");
                menuItem.Add(REFRESH_MENU_KEY, "GridRefreshData", REFRESH_MENU_KEY, "TTTGridRefreshData");

                _toolBar.AddSeparator();
                _presetView.AddToToolbar(_toolBar);
                _toolBar.AddSeparator();
                FilterToolbar.AddCompactModeMenuItems(_toolBar);
                _toolBar.AddSeparator();

                // OLAP inserts
                TryAddCubeRefresh(menuItem);
                _toolBar.Add(menuItem.get_Item(EXCEL_EXPORT_MENY_KEY));
                _toolBar.Refresh();

            }
            catch (Exception exception)
            {
                _portal.Trace.Log(exception, this);
            }
        }


        /// <summary>
        /// The base handler runs first; keys not listed here do nothing in this control.
        /// </summary>
        protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons button)
        {
            base.OnMenuItemClickInternal(sender, button);
            switch (sender.Key)
            {
                case "ViewBrowser":
                    _presetView.ShowBrowser();
                    break;
                case "SaveViews":
                    SaveViewsMenuItemClick(sender);
                    break;
                case EXCEL_EXPORT_MENY_KEY:
                    ExcelExportMenuItemClick();
                    break;
                case REFRESH_MENU_KEY:
                    RefreshMenuItemClick();
                    break;
            }
        }

        /// <summary>
        /// Exports the grid's table together with its measures and dimensions, each list fetched
        /// with the flag set to true.
        /// </summary>
        private void ExcelExportMenuItemClick()
        {
            var exportedDataTable = _pivotGridControlManager.GetDataTableForExcelExport();
            var excelExporter = new ExcelExporter(this, _portal, Application, Container);
            var measures = _pivotGridControlManager.GetMeasures(true).ToList();
            var dimensions = _pivotGridControlManager.GetDimensions(true).ToList();
            
            excelExporter.ExcelExport(measures, dimensions, exportedDataTable);
        }

        /// <summary>
        /// Only a visible filter toolbar triggers a relayout and repaint.
        /// </summary>
        private void FilterToolbarOnResize(Control sender, ref Point position, ref Size size)
        {
            if (!FilterToolbar.Visible)
            {
                return;
            }
            OnResizeFix();
            Refresh();
        }

        /// <summary>
        /// With no selected filters the SQL becomes empty, so loads run unfiltered; needRefreshData
        /// false only repaints without querying.
        /// </summary>
        private void UpdateFilterSqlAndRefresh(FilterToolbar tb, bool needRefreshData = true)
        {
            _filterSql = tb.SelectedFilters.Count > 0 ? tb.SelectedFiltersSQL() : string.Empty;

            if (needRefreshData) RefreshData();
            Refresh();
        }

        private void FilterToolbarOnSelectedFilterChanged(FilterToolbar tb)
        {
            UpdateFilterSqlAndRefresh(tb);
        }

        /// <summary>
        /// Ignores repeated notifications for the same state, so data is reloaded only on a real
        /// visibility change.
        /// </summary>
        private void FilterToolbarOnVisibilityChanged(FilterToolbar filterToolbar, bool visible)
        {
            if(FilterToolbar.Visible == visible)
            {
                return;
            }

            FilterToolbar.Visible = visible;
            UpdateFilterSqlAndRefresh(filterToolbar);
        }
        
        /// <summary>
        /// Measures text with the control skin on a temporary Graphics from the container and
        /// truncates the width to whole pixels.
        /// </summary>
        private int GetTextWidth(string text)
        {
            using (var graphics = Container.CreateGraphics())
            {
                var textSize = Skin.ControlSkin.MeasureString(graphics, text);
                return (int) textSize.Width;
            }
        }

        /// <summary>
        /// The filter toolbar starts hidden with IgnoreRefresh on; OnAppear switches refresh back
        /// on and LoadUserSettings may restore visibility.
        /// </summary>
        private void InitFilterToolbar()
        {
            FilterToolbar = (FilterToolbar)Application.Controls.CreateInstance("FilterToolbar", this);
            FilterToolbar.Visible = false;
            FilterToolbar.IgnoreRefresh = true;
            FilterToolbar.BorderStyle = ToolBarBorderStyle.None;
            FilterToolbar.Size = new Size(0, Application.CurrentStyle.Metrics.BarHeight);

            FilterToolbar.SelectedFilterChanged += FilterToolbarOnSelectedFilterChanged;
            FilterToolbar.VisibilityChanged += FilterToolbarOnVisibilityChanged;
            FilterToolbar.Resize += FilterToolbarOnResize;
        }

        private void InitPresetView()
        {
            _presetView = new Views(this);
            _presetView.OnClearSelectedView += PresetViewOnClearSelectedView;
            _presetView.OnLoadView += PresetViewOnLoadView;
            _presetView.OnSaveView += PresetViewOnSaveView;
        }

        private void InitToolbar()
        {
            _toolBar = (ToolBar)Application.Controls.CreateInstance("ToolBar", this);
            _toolBar.IgnoreRefresh = true;
            _toolBar.BorderStyle = ToolBarBorderStyle.None;
            _toolBar.Size = new Size(0, Application.CurrentStyle.Metrics.BarHeight);
            _toolBar.Visible = true;
            _toolBar.Resize += ToolbarOnResize;
        }

        /// <summary>
        /// Runs OnResize on the current bounds and writes back any position or size it changes.
        /// </summary>
        private void OnResizeFix()
        {
            var position = Position;
            var size = Size;
            OnResize(ref position, ref size);
            Position = position;
            Size = size;
        }

        /// <summary>
        /// Clearing the view removes both the stored view id and the stored grid settings, then
        /// resets the grid, so the next load does not restore the old state.
        /// </summary>
        private void PresetViewOnClearSelectedView()
        {
            if (UserSettings.KeyExists(GUID + "View"))
            {
                UserSettings.RemoveValue(GUID + "View");
            }
            if (UserSettings.KeyExists(GUID + "CurrentUserSettings"))
            {
                UserSettings.RemoveValue(GUID + "CurrentUserSettings");
            }
            _pivotGridControlManager.ResetUserSettings();
        }

        /// <summary>
        /// Preset views store the grid's user-settings XML as-is: loading applies it to the grid,
        /// saving replaces the document content.
        /// </summary>
        private void PresetViewOnLoadView(XMLFile xmldom)
        {
            _pivotGridControlManager.SetUserSettings(xmldom.XMLText);
        }

        private void PresetViewOnSaveView(XMLFile xmldom)
        {
            xmldom.XMLDocument.InnerXml = _pivotGridControlManager.GetUserSettings();
        }

        /// <summary>
        /// With a cube, the cube refresh runs on a background worker and the UI is refreshed when
        /// it completes; without a cube the UI refreshes at once. While the cube is rebuilding only
        /// an information message is shown.
        /// </summary>
        private void RefreshMenuItemClick()
        {
            if (_cubeProvider.HasCube())

            {
                if (_cubeProvider.IsCubeRebuildStatus)
                {
                    Container.Host.BusinessItem.ShowInformation<IInteractive>("CubeIsRebuildError", "Prime");
                    return;
                }
                var bw = new BackgroundWorker();
                bw.DoWork += (o, args) => _cubeProvider.RefreshData();
                bw.RunWorkerCompleted += bw_RunWorkerCompleted;
                bw.RunWorkerAsync();
                return;
            }
            RefreshUI();
        }

        /// <summary>
        /// Runs on the worker's completion thread, so RefreshUI is marshalled onto the form thread
        /// with Invoke; nothing happens when Container is null.
        /// </summary>
        void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            Container?.GetForm().Invoke(new Action(() =>
            {
                RefreshUI();
            }));
        }

        /// <summary>
        /// Reloads data, relays out the control and updates the cube's last-refresh label, in that
        /// order.
        /// </summary>
        private void RefreshUI()
        {
            RefreshData();
            OnResizeFix();
            UpdateCubeLabel();
        }

        /// <summary>
        /// Only a sender whose type is exactly DropDownButtonMenuItem is handled, not a subclass; a
        /// missing selection or an unknown item key does nothing.
        /// </summary>
        private void SaveViewsMenuItemClick(MenuItem sender)
        {
            if (sender.GetType() != typeof (DropDownButtonMenuItem))
            {
                return;
            }
            var dropDownButton = (DropDownButtonMenuItem) sender;
            if (dropDownButton.SelectedItem == null)
            {
                return;
            }
            switch (dropDownButton.SelectedItem.Key)
            {
                case "SaveView":
                    _presetView.Save();
                    return;
                case "SaveViewAs":
                    _presetView.SaveAs();
                    return;
            }
        }

        /// <summary>
        /// Lays out again only when the toolbar is visible and its new size differs from its
        /// current rectangle, so a resize to the same size does not start another layout pass.
        /// </summary>
        private void ToolbarOnResize(Control sender, ref Point position, ref Size size)
        {
            if (_toolBar.Visible)
            {
                if (!_toolBar.Rect.Size.Equals(size))
                {
                    OnResizeFix();
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Without a cube nothing is added. Otherwise the refresh button goes on the toolbar and
        /// any menu entry with the caption key is removed. The caption label is added with a width
        /// measured from its text on first use, and that path returns before the trailing
        /// separator. On later calls the existing label's caption and tooltip are updated only when
        /// they differ, and the tooltip only when its key is non-empty.
        /// </summary>
        private void TryAddCubeRefresh(MenuItem menuItem)
        {
            if(!_cubeProvider.HasCube())
            {
                return;
            }

            _toolBar.Add(menuItem.get_Item(REFRESH_MENU_KEY));
            string lastRefreshCaptionKey;
            string lastRefreshToolTipKey;
            _cubeProvider.GetLastRefreshCaptions(out lastRefreshCaptionKey, out lastRefreshToolTipKey);

            if (MenuItem.get_KeyExists(OLAD_REFRESH_CAPTION_MENU_KEY))
            {
                MenuItem.get_Item(OLAD_REFRESH_CAPTION_MENU_KEY).Remove();
            }

            var cubeLastRefreshCaption = GetCaptionByKey(lastRefreshCaptionKey);
            if (_toolBar.get_Exists(OLAD_REFRESH_CAPTION_MENU_KEY) == false)
            {
                var width = GetTextWidth(cubeLastRefreshCaption);
                _toolBar.Add(OLAD_REFRESH_CAPTION_MENU_KEY, width, lastRefreshCaptionKey, lastRefreshToolTipKey);
                return;
            }
            else
            {
                var oladRefreshCaption = _toolBar[OLAD_REFRESH_CAPTION_MENU_KEY];
                if (oladRefreshCaption.CurrentCaption != cubeLastRefreshCaption)
                {
                    oladRefreshCaption.SetCaptionKey(lastRefreshCaptionKey);
                }
                if (lastRefreshToolTipKey != string.Empty)
                {
                    var cubeToolTipText = GetCaptionByKey(lastRefreshToolTipKey);
                    if (oladRefreshCaption.CurrentToolTipText != cubeToolTipText)
                    {
                        oladRefreshCaption.SetToolTipTextKey(lastRefreshToolTipKey);
                    }
                }
            }
            _toolBar.AddSeparator();
        }

        /// <summary>
        /// Updates an existing last-refresh label after a cube refresh; it does nothing when there
        /// is no cube or the label was never added. Unlike TryAddCubeRefresh, the tooltip key is
        /// applied even when empty.
        /// </summary>
        private void UpdateCubeLabel()
        {
            if (!_cubeProvider.HasCube())
            {
                return;
            }

            string lastRefreshToolTipKey;
            string lastRefreshCaptionKey;
            _cubeProvider.GetLastRefreshCaptions(out lastRefreshCaptionKey, out lastRefreshToolTipKey);
            if (!_toolBar.get_Exists(OLAD_REFRESH_CAPTION_MENU_KEY))
            {
                return;
            }

            var menuItem = _toolBar[OLAD_REFRESH_CAPTION_MENU_KEY];
            var cubeLastRefreshCaption = GetCaptionByKey(lastRefreshCaptionKey);
            if (menuItem.CurrentCaption != cubeLastRefreshCaption)
            {
                menuItem.SetCaptionKey(lastRefreshCaptionKey);
            }
            var cubeToolTipText = GetCaptionByKey(lastRefreshToolTipKey);
            if (menuItem.CurrentToolTipText != cubeToolTipText)
            {
                menuItem.SetToolTipTextKey(lastRefreshToolTipKey);
            }
        }

        #region Obsolete

        /// <summary>
        /// Kept for older controllers; returns a view over an empty field dictionary.
        /// </summary>
        [Obsolete("For contract backward compatibility with old PivotControllers")]
        public PivotView View
        {
            get
            {
                return new PivotView(new System.Collections.Generic.Dictionary<string, Field>());
            }
        }

        /// <summary>
        /// These overloads keep the old signature and always return null without storing anything.
        /// </summary>
        [Obsolete("For contract backward compatibility with old PivotControllers")]
        public Field AddField(string key, Field f)
        {
            return null;
        }

        [Obsolete("For contract backward compatibility with old PivotControllers")]
        public Field AddField(string caption, string colName, string groupColName,
            string translationFormat = "medium", string translation = "", string key = "")
        {
            return null;
        }

        [Obsolete("For contract backward compatibility with old PivotControllers")]
        public Field AddMeasureField(string caption, string colName,
            string valueFormat = "#,##0.00;-#,##0.00; ", bool showTotalLabel = true)
        {
            return null;
        }

        #endregion

        /// <summary>
        /// A null container throws. The grid manager starts hidden until OnAppear, and its export,
        /// refresh and drilldown events are handled here.
        /// </summary>
        public PivotControl(ControlContainer container) : base(container)
        {
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }

            // ImageHelper is initialized with the portal before any toolbar or grid content is
            // built.
            _portal = container.App.Portal;
            ImageHelper.Initialize(_portal);

            Func<string, string> captionCreator = GetCaptionByKey;

            _pivotGridControlManager = new PivotGridControlManager(container, captionCreator) { Visible = false };
            _pivotGridControlManager.ExportData += OnPivotGridControlManagerExportData;

            _pivotGridControlManager.RefreshData += OnPivotGridControlManagerRefreshData;
            _pivotGridControlManager.Drilldown += OnPivotGridControlManagerDrilldown;

            // The toolbar must exist before the preset views and filter toolbar are created,
            // because later layout and ConfigureToolbar rely on all three.
            InitToolbar();
            InitPresetView();
            InitFilterToolbar();

            EditItemGUID = "30e280e7-693e-4230-b48e-37d9f2066666";

            // The cube provider gets a callback to set IgnoreRefresh and a getter for Protection,
            // so it reads the current protection state on each use.
            _cubeProvider = new CubeProvider(_portal, x => IgnoreRefresh = x, () => Protection, Container.BusinessItem);
        }

        /// <summary>
        /// Saves user settings before the base deactivation runs.
        /// </summary>
        public override void DeActivateChain()
        {
            SaveUserSettings();
            base.DeActivateChain();
        }

        public PivotControllerSettings GetPivotControlSettings()
        {
            return _pivotGridControlManager.GetPivotControlSettings();
        }
         
        public override bool SupportsUserSettingVersions() => true;
        
        /// <summary>
        /// Lets listeners replace the SQL, prepares the cube, then loads data for the current
        /// fields.
        /// </summary>
        public override void OnRefreshData()
        {
            RiseOnRefreshingData();
            InitCube();
            LoadData();
        }

        /// <summary>
        /// Rebuilds the toolbar, shows the grid and turns refresh back on for the filter toolbar.
        /// The filter SQL is then recomputed with only a repaint, not a data query.
        /// </summary>
        protected override void OnAppear(bool firstTime)
        {
            base.OnAppear(firstTime);
            ConfigureToolbar();
            _pivotGridControlManager.Visible = true;

            if (FilterToolbar.IgnoreRefresh)
            {
                FilterToolbar.IgnoreRefresh = false;
            }

            UpdateFilterSqlAndRefresh(FilterToolbar, false);
        }

        protected override void OnDisappear()
        {
            base.OnDisappear();
            _pivotGridControlManager.Visible = false;
        }

        /// <summary>
        /// Reads in the order OnGetLayoutStream writes: a version int (read and not checked), the
        /// XML string, then the tab flag. Any read failure initializes the grid with null settings.
        /// </summary>
        protected override void OnSetLayoutStream(ref BinaryReader reader)
        {
            base.OnSetLayoutStream(ref reader);
            try
            {
                reader.ReadInt32();
                _xmlSettings = reader.ReadString();
                _containerHasTabs = reader.ReadBoolean();
                _pivotGridControlManager.InitializeViaXml(_xmlSettings);
            }
            catch
            {
                _pivotGridControlManager.InitializeViaXml(null);
            }
        }

        /// <summary>
        /// Version 1 is written first; null XML is stored as an empty string so ReadString always
        /// has a value.
        /// </summary>
        protected override void OnGetLayoutStream(ref BinaryWriter writer)
        {
            base.OnGetLayoutStream(ref writer);

            var versionNumber = 1;
            writer.Write(versionNumber);
            writer.Write(_xmlSettings??string.Empty);
            writer.Write(_containerHasTabs);
        }

        /// <summary>
        /// The grid is read-only while the control is in edit mode and editable again after leaving
        /// it.
        /// </summary>
        protected override void OnEnterEditmode()
        {
            _pivotGridControlManager.IsReadOnly = true;
            base.OnEnterEditmode();
        }
        protected override void OnLeaveEditmode()
        {
            _pivotGridControlManager.IsReadOnly = false;
            base.OnLeaveEditmode();
        }

        /// <summary>
        /// Only the two designer properties are mirrored into fields; the grid is not
        /// re-initialized here, and the new XML reaches it through the next layout-stream load.
        /// </summary>
        protected override void OnEditPropertyChanged(ref BusinessItem businessItem, string name, object newValue)
        {
            base.OnEditPropertyChanged(ref businessItem, name, newValue);
            switch (name)
            {
                case "PivotXmlSettings":
                    _xmlSettings = (string) newValue;
                    break;
                case "ContainerHasTabs":
                    _containerHasTabs = (bool)newValue;
                    break;
            }
        }

        protected override void OnFillEditProperties(ref BusinessItem businessItem)
        {
            base.OnFillEditProperties(ref businessItem);
            businessItem.Properties["PivotXmlSettings"].Value = _xmlSettings;
            businessItem.Properties["ContainerHasTabs"].Value = _containerHasTabs;
        }

        /// <summary>
        /// Handlers are detached before the grid manager is disposed; each field is nulled so a
        /// second dispose skips what is already gone.
        /// </summary>
        protected override void OnDispose()
        {
            base.OnDispose();

            if (_pivotGridControlManager != null)
            {
                _pivotGridControlManager.RefreshData -= OnPivotGridControlManagerRefreshData;
                _pivotGridControlManager.Drilldown -= OnPivotGridControlManagerDrilldown;
                _pivotGridControlManager.ExportData -= OnPivotGridControlManagerExportData;
                _pivotGridControlManager.Dispose();
                _pivotGridControlManager = null;
            }

            if (_cubeProvider != null)
            {
                _cubeProvider.Dispose();
                _cubeProvider = null;
            }

            if (_toolBar != null)
            {
                _toolBar.Dispose();
                _toolBar = null;
            }

            if (_presetView != null)
            {
                _presetView.Dispose();
                _presetView = null;
            }

            if (FilterToolbar != null)
            {
                FilterToolbar.Dispose();
                FilterToolbar = null;
            }
        }

        /// <summary>
        /// Order matters. Settings are loaded first so the grid has its fields, listeners may then
        /// change the SQL, the cube is initialized with that SQL, the toolbar is rebuilt, and
        /// finally the filter SQL is applied with a full data refresh.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            LoadUserSettings();
            RiseOnRefreshingData();
            InitCube();
            ConfigureToolbar();

            UpdateFilterSqlAndRefresh(FilterToolbar);

            _toolBar.InvalidateDisplay();
            FilterToolbar.InvalidateDisplay();
        }

        /// <summary>
        /// Stacks the toolbar, then the filter toolbar, above the grid. With an 800x600 area, a
        /// 30-pixel toolbar and a visible 28-pixel filter bar, the grid gets top 58 and height 542.
        /// With _containerHasTabs set, top becomes 86 while the height stays 542.
        /// </summary>
        protected override void OnResize(ref Point position, ref Size size)
        {
            int mainToolbarHeight = 0;

            int left = position.X;

            ResizeToolBar(position, size);

            // mainToolbarHeight stays 0 when the main toolbar is hidden, so the grid then starts
            // below the filter toolbar height alone.
            if (_toolBar != null && _toolBar.Visible)
            {
                mainToolbarHeight = _toolBar.Size.Height;
                _toolBar.Size = new Size(size.Width, _toolBar.CalculateHeight(size.Width));

                if (FilterToolbar != null && FilterToolbar.Visible)
                {
                    int positionTop = 0;
                    if (_toolBar != null && _toolBar.Visible)
                    {
                        positionTop = mainToolbarHeight;
                    }

                    FilterToolbar.Position = new Point(0, positionTop);
                    FilterToolbar.Size = new Size(size.Width, FilterToolbar.CalculateHeight(size.Width));
                }
            }

            int filterHeight;
            if (FilterToolbar != null && FilterToolbar.Visible)
            {
                filterHeight = FilterToolbar.Size.Height;
            }
            else
            {
                filterHeight = 0;
            }

            int totalToolBarHeight = mainToolbarHeight + filterHeight;
            
            int top = totalToolBarHeight;

            if (_containerHasTabs)
            {
                top += filterHeight;
            }

            _pivotGridControlManager.Resize(new Point(left, top), new Size(size.Width, size.Height - totalToolBarHeight));
        }

        /// <summary>
        /// Places the toolbar at the origin with the height it needs for the given width. A visible
        /// filter toolbar goes directly below it, whether or not the main toolbar is visible.
        /// </summary>
        private void ResizeToolBar(Point position, Size size)
        {
            _toolBar.Position = new Point(0, 0);
            _toolBar.Size = new Size(size.Width, _toolBar.CalculateHeight(size.Width));

            if (FilterToolbar != null && FilterToolbar.Visible)
            {
                FilterToolbar.Position = new Point(0, _toolBar.Size.Height);
                FilterToolbar.Size = new Size(size.Width, FilterToolbar.CalculateHeight(size.Width));    
            }
        }

        /// <summary>
        /// The container gets the first chance to handle the export; the default export popup opens
        /// only when no handler marks the event handled.
        /// </summary>
        private void OnPivotGridControlManagerExportData(object sender, ExportDataEventArgs eventArgs)
        {
            var exportSelectedDataControlEvent = new OnExportSelectedData()
            {
                BrowseGuid = eventArgs.BrowseGuid,
                Caption = eventArgs.Caption,
                Items = eventArgs.Items
            };

            Container.RaiseControlEvent(this, exportSelectedDataControlEvent);

            if (exportSelectedDataControlEvent.Handled)
            {
                return;
            }

            PopupFormHelper.ShowExportDataFrom(eventArgs);
        }

        /// <summary>
        /// Requires at least one dimension and one measure. The loaded rows are limited by the
        /// cell's WhereValues on top of the current SQL and filter, and are shown in a popup titled
        /// by the "Records" caption.
        /// </summary>
        private void OnPivotGridControlManagerDrilldown(object sender, DrilldownEventArgs e)
        {
            var measures = _pivotGridControlManager.GetMeasures(false).ToList();
            var dimensions = _pivotGridControlManager.GetDimensions(false).ToList();

            if (dimensions.Count == 0 || measures.Count == 0)
            {
                return;
            }

            var dt = LoadDataHelper.GetDataTable(dimensions, measures, _sqlStatement, _filterSql, Container.BusinessItem, GetTable, e.WhereValues);
            
            var title = GetCaptionByKey("Records");

            PopupFormHelper.ShowDrilldownFrom(dt, dimensions, measures, title);
        }

        private void OnPivotGridControlManagerRefreshData(object sender, EventArgs e)
        {
            RefreshData();
        }

        /// <summary>
        /// Passes the current SQL and IgnoreRefresh to the cube provider and keeps the statement it
        /// returns. A locked item shows a rebuild message, is logged and is rethrown to the caller.
        /// </summary>
        private void InitCube()
        {
            try
            {
                _sqlStatement = _cubeProvider.InitCube(_sqlStatement, IgnoreRefresh);
            }
            catch (BW2ItemIsLockedException)
            {
                Container.Host.BusinessItem.ShowInformation<IInteractive>("CubeIsRebuildError", "Prime");
                Container.Host.BusinessItem.Portal.Trace.Log("The cube is in a locked state due cube is updated.", this);
                throw;
            }
        }

        /// <summary>
        /// Query callback used by LoadDataHelper. It throws InvalidOperationException when the
        /// portal or the business item is missing, and runs the statement after the business item's
        /// ReplaceSQL in a transactional script. A timeout-caused BW2IOException shows a message
        /// and is rethrown; other BW2IOExceptions are swallowed and the method returns null.
        /// </summary>
        private Table GetTable(string statement)
        {
            if (ReferenceEquals(_portal, null) || Container?.BusinessItem == null)
            {
                throw new InvalidOperationException("GetTable");
            }

            using (DBScript dbScript = _portal.CreateTransactionalDBScript())
            {
                dbScript.AddCommandTimeout(DbTimeoutMilliseconds);
                dbScript.Timeout = DbTimeoutMilliseconds;
                dbScript.AddSelect("statement", Container.BusinessItem.ReplaceSQL(statement, false));
                try
                {
                    return dbScript.Execute().GetTable("statement");
                }
                catch (BW2IOException ex)
                {
                    if (ex.InnerException is System.Net.WebException webException
                        && webException.Status == System.Net.WebExceptionStatus.Timeout)
                    {
                        Container.Host.BusinessItem.ShowInformation<IInteractive>("PivotLoadTimeoutError", "Prime");
                        throw;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Handlers may replace the SQL statement; an unhandled event keeps the current one.
        /// </summary>
        private void RiseOnRefreshingData()
        {
            var onRefreshingDataEvent = new OnRefreshingData {SqlStatement = _sqlStatement};
            Container.RaiseControlEvent(this, onRefreshingDataEvent);
            if (onRefreshingDataEvent.Handled)
            {
                _sqlStatement = onRefreshingDataEvent.SqlStatement;
            }
        }

        /// <summary>
        /// The grid's data source is cleared when there are no dimensions, no measures or no SQL;
        /// otherwise a table is built from the statement plus the filter SQL.
        /// </summary>
        private void LoadData()
        {
            var measures = _pivotGridControlManager.GetMeasures(false).ToList();
            var dimensions = _pivotGridControlManager.GetDimensions(false).ToList();

            if (dimensions.Count == 0 || measures.Count == 0)
            {
                _pivotGridControlManager.SetDataSource(null);
                return;
            }

            if (string.IsNullOrEmpty(_sqlStatement))
            {
                _pivotGridControlManager.SetDataSource(null);
                return;
            }

            DataTable dataTable = LoadDataHelper.GetDataTable(dimensions, measures, _sqlStatement, _filterSql, Container.BusinessItem, GetTable);

            _pivotGridControlManager.SetDataSource(dataTable);
        }

        /// <summary>
        /// Runs once per instance. It applies stored grid settings, then the stored view, which may
        /// override them, then filter-toolbar visibility. A view that fails to load has its key
        /// removed; any other failure is logged and all of this control's settings are cleared.
        /// </summary>
        private void LoadUserSettings()
        {
            if (_hasUserSettingsBeenLoaded)
            {
                return;
            }
            try
            {
                if (UserSettings.KeyExists(GUID + "CurrentUserSettings"))
                {
                    var userSettings = UserSettings.GetString(GUID + "CurrentUserSettings");
                    _pivotGridControlManager.SetUserSettings(userSettings); 
                }
                if (UserSettings.KeyExists(GUID + "View") && UserSettings.GetString(GUID + "View") != string.Empty)
                {
                    try
                    {
                        _presetView.LoadView(UserSettings.GetString(GUID + "View"));
                    }
                    catch (Exception)
                    {
                        UserSettings.RemoveValue(GUID + "View");
                    }
                }

                if (UserSettings.KeyExists(GUID + "FilterToolbar_Visible"))
                {
                    FilterToolbar.Visible = UserSettings.GetBoolean(GUID + "FilterToolbar_Visible");
                }

                _hasUserSettingsBeenLoaded = true;
            }
            catch (Exception e)
            {
                _portal.Trace.Log(e, this);
                RestoreLayout();
            }
        }

        /// <summary>
        /// Removes every user setting prefixed with GUID while IgnoreRefresh is on, and always
        /// switches it back off afterwards.
        /// </summary>
        private void RestoreLayout()
        {
            try
            {
                IgnoreRefresh = true;
                UserSettings.RemoveAllValuesByPrefix(GUID);
            }
            finally
            {
                IgnoreRefresh = false;
            }
        }

        /// <summary>
        /// Stores the selected view id. With no selection, an existing "View" key is removed only
        /// when its stored value is empty. Filter visibility and grid settings are always saved
        /// before writing, and a failure is logged and clears all of this control's settings.
        /// </summary>
        private void SaveUserSettings()
        {
            try
            {
                if (_presetView.SelectedViewGUID != string.Empty)
                {
                    UserSettings.SetValue(GUID + "View", _presetView.SelectedViewGUID);
                }
                else
                {
                    if (UserSettings.GetString(GUID + "View") == string.Empty)
                    {
                        UserSettings.RemoveValue(GUID + "View");
                    }
                }

                UserSettings.SetValue(GUID + "FilterToolbar_Visible", FilterToolbar.Visible);

                var currentUserSettings = _pivotGridControlManager.GetUserSettings();
                UserSettings.SetValue(GUID + "CurrentUserSettings", currentUserSettings);

                UserSettings.Write();
            }
            catch (Exception e)
            {
                _portal.Trace.Log(e, this);
                RestoreLayout();
            }
        }

        /// <summary>
        /// Event argument types pass values by key through the ControlEventArg indexer; each getter
        /// calls ToString on the stored value.
        /// </summary>
        public class OnFilterIDColumn : ControlEventArg
        {
            public OnFilterIDColumn() : base(nameof(OnFilterIDColumn), null)
            {
            }

            public string FilterIDColumn
            {
                get { return this["FilterIDColumn"].ToString(); }
                set { this["FilterIDColumn"] = value; }
            }
        }

        public class OnFilterKeys : ControlEventArg
        {
            public OnFilterKeys() : base(nameof(OnFilterKeys), null)
            {
            }

            public string FilterKeys
            {
                get { return this["FilterKeys"].ToString(); }
                set { this["FilterKeys"] = value; }
            }
        }

        public class OnFilterMatching : ControlEventArg
        {
            public OnFilterMatching() : base(nameof(OnFilterMatching), null)
            {
            }

            public bool IsFilterMatching
            {
                // A stored bool turns into "True" or "False" through ToString, which Boolean.Parse
                // reads back.
                get { return Boolean.Parse(this["IsFilterMatching"].ToString()); }
                set { this["IsFilterMatching"] = value; }
            }

            public string Key
            {
                get { return this["Key"].ToString(); }
                set { this["Key"] = value; }
            }
        }

        public class OnFilterWizardKey : ControlEventArg
        {
            public OnFilterWizardKey() : base(nameof(OnFilterWizardKey), null)
            {
            }

            public string FilterWizardKey
            {
                get { return this["FilterWizardKey"].ToString(); }
                set { this["FilterWizardKey"] = value; }
            }
        }

        public class OnRefreshingData : ControlEventArg
        {
            public OnRefreshingData() : base(nameof(OnRefreshingData), null)
            {
            }

            public string SqlStatement
            {
                get { return this["SqlStatement"].ToString(); }
                set { this["SqlStatement"] = value; }
            }
        }

        public class OnExportSelectedData : ControlEventArg
        {
            public OnExportSelectedData() : base(nameof(OnExportSelectedData), null)
            {
            }

            public string BrowseGuid
            {
                // BrowseGuid is the only getter here that returns null when the stored value is
                // null.
                get { return this["BrowseGuid"]?.ToString(); }
                set { this["BrowseGuid"] = value; }
            }

            public string Caption
            {
                get { return this["Caption"].ToString();}
                set { this["Caption"] = value; }
            }

            public System.Collections.Generic.HashSet<object> Items
            {
                // Items is cast back to the HashSet stored by the setter.
                get { return (System.Collections.Generic.HashSet<object>) this["Items"]; }
                set { this["Items"] = value; }
            }
        }
    }
}
