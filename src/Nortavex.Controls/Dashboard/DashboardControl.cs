/*
 * Hosts a dashboard that switches between a read-only viewer and an editable designer, and keeps
 * the dashboard's XML definition in a business item property. Data for each data source is fetched
 * on demand in the DataLoading handler. The container is first offered a RefreshingData event; if
 * it does not handle it, a query definition is loaded by the data source's name. The table is then
 * filled using SQL filters taken from an attached filter toolbar. Query definitions are cached by
 * data source name, and that cache feeds both the filter keys reported through IFilterable and the
 * list of cubes the toolbar offers to rebuild. Cube rebuilds run on background workers and marshal
 * back to the form's thread to reload data and refresh a last-refresh label.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.CodeParser;
using DevExpress.DashboardCommon;
using DevExpress.DashboardCommon.Native;
using DevExpress.DashboardWin;
using DevExpress.DataAccess.Native;
using DevExpress.Utils;
using DevExpress.XtraLayout.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.Dashboard.DataSource;
using Application = OblaTec.BW2Browser.Application;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;

namespace Nortavex.Controls.Dashboard
{
    /// <summary>
    /// Wraps a dashboard viewer or designer as the inner control and implements IFilterable, so a
    /// filter toolbar can narrow the data each data source loads.
    /// </summary>
    [System.ComponentModel.DesignerCategory("DataControls")]
    public class DashboardControl : WindowsWrapperControl, IFilterable
    {
        /// <summary>
        /// Key of the toolbar item that shows the last cube refresh, used to find an existing label
        /// so it is updated instead of being added a second time.
        /// </summary>
        private const string CubeLastRefreshLabel = "CubeLastRefreshLabel";
        /// <summary>
        /// Business item property that holds the dashboard XML; a change to it reloads the
        /// dashboard, and a save writes the serialized dashboard back into it.
        /// </summary>
        private const string DefinitionPropertyName = "Dashboard_DefinitionXML";
        /// <summary>
        /// Role the current user must hold, together with m_CanSwitchToDesigner, before the design
        /// button is placed on the toolbar.
        /// </summary>
        private const string BaseDataAdministrationRoleGuid = "00427188-f400-48b1-8671-ff6e22b4a870";

        private readonly FilterToolbar _filterToolbar;
        private DevExpress.DashboardCommon.Dashboard _dashboard;
        private DashboardViewer _dashboardViewerControl;
        private DashboardDesignerControl _dashboardDesignerControl;
        private Translator m_Translator;
        private bool m_CanSwitchToDesigner;
        /// <summary>
        /// True while the designer is shown; DataLoading then builds its filters without a toolbar,
        /// so every filter SQL becomes "(0=1)".
        /// </summary>
        private bool m_SwitchedToDesigner;
        /// <summary>
        /// Cached label text; null means AddCubeRefreshLabel queries the database again, and a
        /// finished cube rebuild resets it to null.
        /// </summary>
        private string _CubeLastRefreshText;
        /// <summary>
        /// Query definitions keyed by data source name, filled in DataLoading; only the first
        /// definition seen for a name is stored and is never replaced.
        /// </summary>
        private Dictionary<string, QueryDefinition> m_QueryDefinitions;
        /// <summary>
        /// The cube refresh service is resolved only when the first rebuild worker runs, not when
        /// the control is created.
        /// </summary>
        private readonly Lazy<ICubeRefreshService> cubeRefreshService = new Lazy<ICubeRefreshService>(() => ContainerFactory.GetItem<ICubeRefreshService>());

        public DashboardControl(ControlContainer c)
            : base(c)
        {
            EditItemGUID = "cc53ad25-56f7-44ec-b35d-6f9e9d695bbb";
            m_Translator = new Translator(Application.Portal.Translation);
            m_QueryDefinitions = new Dictionary<string, QueryDefinition>();
            // The toolbar starts hidden and with IgnoreRefresh set; the first OnLayout clears the
            // flag and redraws it.
            _filterToolbar = Application.Controls.CreateInstance("FilterToolbar", this) as FilterToolbar;
            if (_filterToolbar != null)
            {
                _filterToolbar.Visible = false;
                _filterToolbar.IgnoreRefresh = true;
                _filterToolbar.BorderStyle = ToolBarBorderStyle.None;
                // Width stays 0 here; GetControlTopPosition sets the real position and size
                // whenever the toolbar is visible.
                _filterToolbar.Size = new Size(0, Application.CurrentStyle.Metrics.BarHeight);
                _filterToolbar.VisibilityChanged += _filterToolbar_VisibilityChanged;
                _filterToolbar.SelectedFilterChanged += _filterToolbar_SelectedFilterChanged;
                _filterToolbar.Resize += _filterToolbar_Resize;
            }
            // BeforeCheckSave serializes the dashboard into the property when modified, and
            // PropertyChanged reloads it when that property changes.
            c.BusinessItem.BeforeCheckSave += BusinessItem_BeforeCheckSave;
            c.BusinessItem.PropertyChanged += BusinessItem_PropertyChanged;
            _dashboard = new DevExpress.DashboardCommon.Dashboard();
            _dashboard.Title.Visible = false;
            _dashboard.DataLoading += _dashboard_DataLoading;
            _dashboard.ItemCollectionChanged += _dashboard_ItemCollectionChanged;
            _dashboardViewerControl = new DashboardViewer();
            _dashboardViewerControl.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            _dashboardViewerControl.Dashboard = _dashboard;
            _dashboardViewerControl.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs;
            SetInnerControl(_dashboardViewerControl);
        }

        void BusinessItem_PropertyChanged(BusinessProperty sender, object OldValue)
        {
            // Exact, case-sensitive match on the definition property; changes to any other
            // property are ignored.
            if (string.CompareOrdinal(sender.Name, DefinitionPropertyName) == 0)
            {
                LoadDashboardDefinition();
                _filterToolbar.Refresh();
            }
        }

        private void BusinessItem_BeforeCheckSave(BusinessItem sender, ref bool Cancel)
        {
            // Modified is set by SwitchToDesigner, so any save after the designer has been opened
            // serializes the dashboard again.
            if (Modified)
            {
                SaveDashboardDefinition();
            }
        }

        private void _dashboard_ItemCollectionChanged(object sender, DevExpress.DataAccess.NotifyingCollectionChangedEventArgs<DevExpress.DashboardCommon.DashboardItem> e)
        {
            // Each newly added item has its name replaced by the caption GetCaptionByKey returns
            // for that name.
            foreach (DevExpress.DashboardCommon.DashboardItem item in e.AddedItems)
            {
                item.Name = GetCaptionByKey(item.Name);
            }
        }

        private void _dashboard_DataLoading(object sender, DevExpress.DashboardCommon.DashboardDataLoadingEventArgs e)
        {
            // In the designer the filters wrap a null toolbar, so the designer loads data under
            // the always-false condition and with no selected filters.
            var filters = m_SwitchedToDesigner ? new QueryDefinitionFilters(null) : new QueryDefinitionFilters(_filterToolbar);

            var refreshingData = new RefreshingData
            {
                Filters = filters,
                DataSourceName = e.DataSource.Name,
            };

            // Lets the container supply the query definition; a handler that sets Handled must
            // also set QueryDefinition, and it may replace Filters as well.
            Container.RaiseControlEvent(this, refreshingData);

            QueryDefinition queryDefinition = null;
            if (refreshingData.Handled)
            {
                queryDefinition = refreshingData.QueryDefinition;
            }
            else
            {
                queryDefinition = QueryDefinition.Load(Application.Portal, e.DataSource.Name);
            }

            // Only the first definition per name is cached, so cube names and filter keys come
            // from the earliest load of each data source.
            if (!m_QueryDefinitions.ContainsKey(e.DataSource.Name))
            {
                m_QueryDefinitions.Add(e.DataSource.Name, queryDefinition);
            }
            
            // Uses the filters stored on the event argument, which may be ones a handler
            // substituted, not necessarily the local variable.
            e.Data = queryDefinition.LoadDataTable(Application.Portal, refreshingData.Filters);
        }

        void _filterToolbar_Resize(OblaTec.BW2Browser.Forms.Control sender, ref Point Position, ref Size Size)
        {
            // The toolbar's resizes are forwarded to this control's layout only while the toolbar
            // is visible.
            if (_filterToolbar.Visible)
            {
                OnResize(ref Position, ref Size);
                Refresh();
            }
        }

        protected override void OnDispose()
        {
            // Both inner controls are disposed and nulled; bw_RunWorkerCompleted checks the viewer
            // for null so a rebuild that finishes later does nothing.
            if (_dashboardViewerControl != null)
            {
                _dashboardViewerControl.Dispose();
                _dashboardViewerControl = null;
            }
            if (_dashboardDesignerControl != null)
            {
                _dashboardDesignerControl.Dispose();
                _dashboardDesignerControl = null;
            }
            base.OnDispose();
        }

        protected override void OnInit()
        {
            base.OnInit();
            // Loads after base initialization so Container and its business item are available.
            LoadDashboardDefinition();
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // If no data source exists yet, for example because the definition was not available
            // at init, loading is tried again on layout.
            if(_dashboard.DataSources.Count == 0)
            {
                LoadDashboardDefinition();
            }
            // Runs once: the first layout enables refresh on the toolbar and invalidates its
            // display.
            if (_filterToolbar.IgnoreRefresh)
            {
                _filterToolbar.IgnoreRefresh = false;
                _filterToolbar.InvalidateDisplay();
            }
        }

        protected override void OnSetLayoutStream(ref BinaryReader Reader)
        {
            base.OnSetLayoutStream(ref Reader);
            try
            {
                // The designer flag is read after the base layout data; if reading fails, the
                // exception is swallowed and the previous value is kept.
                m_CanSwitchToDesigner = Reader.ReadBoolean();
            }
            catch
            {
            }
        }

        protected override void OnGetLayoutStream(ref BinaryWriter Writer)
        {
            base.OnGetLayoutStream(ref Writer);
            // Written after the base layout data, in the same order OnSetLayoutStream reads it.
            Writer.Write(m_CanSwitchToDesigner);
        }

        protected override void OnEditPropertyChanged(ref BusinessItem EditItem, string Name, object NewValue)
        {
            base.OnEditPropertyChanged(ref EditItem, Name, NewValue);
            if (Name == "DesignerActive")
            {
                // The "DesignerActive" edit property sets whether the design button may appear,
                // and the toolbar is rebuilt at once to reflect it.
                m_CanSwitchToDesigner = (bool)NewValue;
                ConfigureToolBar();
            }
        }

        void _filterToolbar_SelectedFilterChanged(FilterToolbar tb)
        {
            // Reloading raises DataLoading again for the data sources, which then pick up the
            // toolbar's new filter SQL.
            _dashboardViewerControl.ReloadData();
        }

        void _filterToolbar_VisibilityChanged(FilterToolbar tb, bool Visible)
        {
            _filterToolbar.Visible = Visible;
            ResizeControl();
            // Data is reloaded after the layout change so it matches the toolbar's current
            // filters.
            _filterToolbar_SelectedFilterChanged(tb);
        }

        protected override int GetControlTopPosition()
        {
            // Example: base top 30, caption width 80, control width 500 puts the toolbar at
            // (80,30) with size 420x26, and the method returns 56.
            int topPosition = base.GetControlTopPosition();
            if (_filterToolbar.Visible)
            {
                var captionWidth = GetCaptionWidth();
                _filterToolbar.Position = new Point(captionWidth, topPosition);
                _filterToolbar.Size = new Size(Size.Width - captionWidth, 26);
                topPosition += _filterToolbar.Size.Height;
            }
            return topPosition;
        }

        protected override void OnConfigureMenuItems()
        {
            base.OnConfigureMenuItems();
            // These keys are matched in OnMenuItemClick and OnConfigureToolBar; RebuildCube uses
            // the same caption as Refresh but a different icon.
            MenuItem.Add("SwitchToDesigner", "Design", "edit", "");
            MenuItem.Add("SwitchToView", "View", "ShowViewBrowser", "");
            MenuItem.Add("Preview", "Preview", "PrintPreview", "");
            MenuItem.Add("Refresh", "Refresh", "refresh", "TTTGridRefreshData");
            MenuItem.Add("RebuildCube", "Refresh", "mispivot", "TTTGridRefreshData");
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            // Focus moves to the inner control before any action is dispatched.
            InnerControl.Focus();
            switch (Key)
            {
                case "SwitchToView":
                    SwitchToView();
                    break;
                case "SwitchToDesigner":
                    SwitchToDesigner();
                    break;
                case "Preview":
                    _dashboardViewerControl.ShowPrintPreview();
                    break;
                case "Refresh":
                    _dashboardViewerControl.ReloadData();
                    break;
                case "RebuildCube":
                    RebuildCubes();
                    break;
            }
        }

        protected override void OnConfigureToolBar(ToolBar tb)
        {
            // The toolbar is rebuilt from scratch each time: the viewer gets its full set of
            // items, while the designer gets only the button to switch back.
            tb.Clear(true);
            if (InnerControl != null)
            {
                if (InnerControl is DevExpress.DashboardWin.DashboardViewer)
                {
                    if (m_CanSwitchToDesigner && Application.Portal.User.IsInRole(BaseDataAdministrationRoleGuid))
                    {
                        tb.Add(MenuItem.get_Item("SwitchToDesigner"), false, 0);
                    }
                    tb.Add(MenuItem.get_Item("Preview"), false, 0);
                    _filterToolbar.AddCompactModeMenuItems(tb);
                    tb.Add(MenuItem.get_Item("Refresh"), false, 0);
                    // Rebuild and the refresh label appear only when cached query definitions name
                    // cubes, so before any data has loaded neither is shown.
                    if( GetReferencedCubeNames().Count > 0 )
                    {
                        tb.Add(MenuItem.get_Item("RebuildCube"), false, 0);
                        AddCubeRefreshLabel(tb);
                    }
                }
                else
                {
                    tb.Add(MenuItem.get_Item("SwitchToView"), false, 0);
                }
            }
        }

        public void SwitchToView()
        {
            // Clearing the flag lets later data loads use the real toolbar filters again.
            m_SwitchedToDesigner = false;
            if (_dashboardDesignerControl != null)
            {
                // The designer is disposed here, so the next SwitchToDesigner creates a fresh one.
                _dashboardDesignerControl.Dispose();
                _dashboardDesignerControl = null;
            }
            TranslateCaptionKeys();
            // The viewer's dashboard is set to null and then back to the same instance, so it is
            // attached anew after design changes.
            _dashboardViewerControl.Dashboard = null;
            _dashboardViewerControl.Dashboard = _dashboard;
            SetInnerControl(_dashboardViewerControl);
            ResizeControl();
            OnAppear(false);
        }

        public void SwitchToDesigner()
        {
            m_SwitchedToDesigner = true;

            // Every query name the portal knows is added as an object data source so the designer
            // can bind to it; sources no item uses are removed again on save.
            foreach (var queryName in QueryDefinition.LoadNames(Application.Portal))
            {
                if (!_dashboard.DataSources.ContainsName(queryName))
                {
                    _dashboard.DataSources.Add(new DashboardObjectDataSource(queryName));
                    _dashboard.DataSources[_dashboard.DataSources.Count - 1].ComponentName = queryName;
                }
            }
            // Captions are restored to their keys before the dashboard is handed to the designer.
            RestoreCaptionKeys();
            if (_dashboardDesignerControl == null)
            {
                _dashboardDesignerControl = new DashboardDesignerControl(_dashboard);
            }
            SetInnerControl(_dashboardDesignerControl);
            // Marks the control modified even if nothing is edited, which forces a serialize on
            // the next save check.
            Modified = true;
            ResizeControl();
            OnAppear(false);
        }

        private void TranslateCaptionKeys()
        {
            // The translator is cleared before translating, so it only holds the mapping for the
            // current dashboard; RestoreCaptionKeys clears it after restoring.
            m_Translator.Clear();
            m_Translator.Translate(_dashboard);
        }

        private void RestoreCaptionKeys()
        {
            m_Translator.Restore(_dashboard);
            m_Translator.Clear();
        }

        private void LoadDashboardDefinition()
        {

            var loadingDefinition = new LoadingDefinition();

            Container.RaiseControlEvent(this, loadingDefinition);

            string definition = null;
            // A handled LoadingDefinition event takes precedence over the business property; if
            // neither yields XML, the dashboard is left as it was.
            if (loadingDefinition.Handled)
            {
                definition = loadingDefinition.DefinitionXml;
            }
            else if (Container.BusinessItem != null && Container.BusinessItem.Properties.Exists(DefinitionPropertyName))
            {
                definition = Container.BusinessItem.Properties[DefinitionPropertyName].Value as string;
            }
            if (!string.IsNullOrEmpty(definition))
            {
                // The XML string is encoded as UTF-8 bytes for the dashboard's stream loader.
                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(definition)))
                {
                    _dashboard.LoadFromXml(stream);
                }
            }
            // Captions are translated even when nothing was loaded.
            TranslateCaptionKeys();
        }

        private void SaveDashboardDefinition()
        {
            if (Container.BusinessItem != null && Container.BusinessItem.Properties.Exists(DefinitionPropertyName))
            {
                using (var stream = new MemoryStream())
                {
                    // Collects the distinct data source names that data items actually use; items
                    // without a data source or with an empty name are skipped.
                    var usedDataSource = new HashSet<string>();
                    foreach (var item in _dashboard.Items)
                    {
                        var dataSourceItem = item as DataDashboardItem;
                        if (dataSourceItem != null && dataSourceItem.DataSource != null && !string.IsNullOrEmpty(dataSourceItem.DataSource.Name) && !usedDataSource.Contains(dataSourceItem.DataSource.Name))
                        {
                            usedDataSource.Add(dataSourceItem.DataSource.Name);
                        }
                    }
                    // The index advances only when a source is kept, because RemoveAt shifts later
                    // entries down. With A, B, C where only B is used: A is removed, B is kept,
                    // then C is removed, leaving B.
                    for (int i = 0; i < _dashboard.DataSources.Count; )
                    {
                        if (!usedDataSource.Contains(_dashboard.DataSources[i].Name))
                        {
                            _dashboard.DataSources.RemoveAt(i);
                        }
                        else
                        {
                            i++;
                        }
                    }
                    // The dashboard is saved with restored captions and translated again straight
                    // after, so the viewer keeps showing translated text.
                    RestoreCaptionKeys();

                    _dashboard.SaveToXml(stream);
                    TranslateCaptionKeys();
                    // The stream is rewound to its start so the reader gets the whole XML just
                    // written.
                    stream.Position = 0;
                    using (var reader = new StreamReader(stream))
                    {
                        var definition = reader.ReadToEnd();
                        Container.BusinessItem.Properties[DefinitionPropertyName].Value = definition;
                    }
                }
            }
        }

        private void RebuildCubes()
        {
            foreach(var cubeName in GetReferencedCubeNames())
            {
                // Looks up the cube's item ID by name; 0 means no cube with that name was found.
                var cubeId = Application.Portal.Cache.get_LookupItemID("3bee0d0c-a81a-4841-8bd6-7164f808705c", cubeName, "[{Cube_Name}]", false);
                // If any cube is locked, an information message is shown and the remaining cubes
                // are skipped; workers already started keep running.
                if(Application.Portal.IsLocked(cubeId))
                {
                    Container.Host.BusinessItem.ShowInformation<IInteractive>("CubeIsRebuildError", "Prime", false, null);
                    return;
                }
                
                if (cubeId != 0)
                {
                    // One worker per cube, each with its own completion handler, so two referenced
                    // cubes cause two data reloads.
                    var bw = new BackgroundWorker();
                    bw.DoWork += (o, args) => cubeRefreshService.Value.RefreshCube(cubeId);
                    bw.RunWorkerCompleted += bw_RunWorkerCompleted;
                    bw.RunWorkerAsync();
                }
            }
        }

        void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Invoke runs the update on the form's thread; nothing happens if Container is null or
            // the viewer has already been disposed.
            Container?.GetForm().Invoke(new MethodInvoker(() => { 
                if (_dashboardViewerControl == null)
                {
                    return;
                }
                // The cached text is cleared so the label is rebuilt from the cubes' current
                // refresh data.
                _CubeLastRefreshText = null;
                _dashboardViewerControl.ReloadData();
                AddCubeRefreshLabel(ToolBar);
            }));
        }

        private void AddCubeRefreshLabel(ToolBar tb)
        {

            // The database is queried only when no text is cached yet.
            if ( _CubeLastRefreshText == null )
            {
                var cubeIDs = new List<long>();

                foreach (var cubeName in GetReferencedCubeNames())
                {
                    var cubeId = Application.Portal.Cache.get_LookupItemID("3bee0d0c-a81a-4841-8bd6-7164f808705c", cubeName, "[{Cube_Name}]", false);
                    if( cubeId != 0)
                    {
                        cubeIDs.Add(cubeId);
                    }
                }

                if(cubeIDs.Count > 0)
                {
                    // Selects the oldest refresh among the referenced cubes: cubes refreshed at
                    // 08:00 and 10:00 give the 08:00 row.
                    var table = Application.Portal.GetTable("SELECT TOP 1 Cube_LastRefreshDate, Cube_LastRefresh_User_ID FROM tbw2Cubes WHERE Cube_ID IN (" + string.Join(",", cubeIDs) + ") ORDER BY Cube_LastRefreshDate ASC");

                    if( table.RowCount > 0 )
                    {
                        var lastRefreshDate = Convert.ToDateTime(table.GetValue(0, 0));
                        // The label reads short date, short time, then the short text of the user
                        // who ran that refresh.
                        _CubeLastRefreshText = string.Format("{0} {1}, {2}", lastRefreshDate.ToShortDateString(), lastRefreshDate.ToShortTimeString(), Application.Portal.Cache.GetItemTextShort(Convert.ToInt64(table.GetValue(0,1))));
                    }
                }
            }


            // An empty or null text adds no label.
            if (!string.IsNullOrEmpty(_CubeLastRefreshText))
            {
                // An existing label only gets its new caption; otherwise the text is measured so
                // the new item is wide enough to show it.
                if (tb.get_Exists(CubeLastRefreshLabel))
                {
                    tb[CubeLastRefreshLabel].SetCaptionKey(_CubeLastRefreshText);
                }
                else
                {
                    using (var g = Container.CreateGraphics())
                    {
                        var labelWidth = (int)Skin.ControlSkin.MeasureString(g, _CubeLastRefreshText).Width;
                        tb.Add(CubeLastRefreshLabel, labelWidth, _CubeLastRefreshText, string.Empty, 0);
                    }
                }
            }
        }

        /// <summary>
        /// Builds the union of semicolon-separated cube names from the cached definitions;
        /// duplicate names collapse and data sources without a cached definition contribute
        /// nothing.
        /// </summary>
        private IList<string> GetReferencedCubeNames()
        {
            var cubes = new HashSet<string>();

            if (_dashboard != null && _dashboard.DataSources != null)
            {
                foreach (var ds in _dashboard.DataSources)
                {
                    var queryDefinition = m_QueryDefinitions.ContainsKey(ds.Name) ? m_QueryDefinitions[ds.Name] : null;
                    if (queryDefinition != null && !string.IsNullOrEmpty(queryDefinition.CubeNames))
                    {
                        foreach (var cubeName in queryDefinition.CubeNames.Split(';'))
                        {
                            cubes.Add(cubeName);
                        }
                    }
                }
            }

            return cubes.ToArray();
        }

        /// <summary>
        /// Joins each distinct FilterKeys string with ";". Definitions with "X", "X" and "Y" give
        /// "X;Y"; each string is compared whole, not split first.
        /// </summary>
        string IFilterable.FilterKeys()
        {
            var keys = new HashSet<string>();
            if (_dashboard != null && _dashboard.DataSources != null)
            {
                foreach (var ds in _dashboard.DataSources)
                {
                    var queryDefinition = m_QueryDefinitions.ContainsKey(ds.Name) ? m_QueryDefinitions[ds.Name] : null;
                    if (queryDefinition != null && !string.IsNullOrEmpty(queryDefinition.FilterKeys) && !keys.Contains(queryDefinition.FilterKeys))
                    {
                        keys.Add(queryDefinition.FilterKeys);
                    }
                }
            }
            
            return string.Join(";", keys);
        }

        FilterToolbar IFilterable.FilterToolbar 
        {
            get { return _filterToolbar; }
        }

        /// <summary>
        /// This control gives fixed answers here: no wizard key, an empty ID column, and no key
        /// ever matches.
        /// </summary>
        string IFilterable.FilterWizardConfigurationKey()
        {
            return null;
        }

        string IFilterable.IDColumn()
        {
            return string.Empty;
        }

        bool IFilterable.IsMatching(string Key)
        {
            return false;
        }

        /// <summary>
        /// Adapts the filter toolbar to QueryDefinition.IFilters; a null toolbar stands for
        /// designer mode.
        /// </summary>
        private class QueryDefinitionFilters : QueryDefinition.IFilters
        {
            private readonly FilterToolbar _filterToolbar;

            public QueryDefinitionFilters(FilterToolbar filterToolbar)
            {
                _filterToolbar = filterToolbar;
            }

            public string GetSelectedFiltersSQL(string filterKey)
            {
                if (_filterToolbar == null)
                {
                    // "(0=1)" is always false, so a query filtered with it returns no rows.
                    return "(0=1)";
                }
                return _filterToolbar.SelectedFiltersSQL(filterKey);
            }

            public IEnumerable<SimpleSQLFilter> GetSelectedFilters()
            {
                if (_filterToolbar == null)
                {
                    // Without a toolbar this returns null, not an empty sequence.
                    return null;
                }

                return _filterToolbar.SelectedFilters;
            }
        }


        /// <summary>
        /// Control event argument that carries only its event name.
        /// </summary>
        public class OnFilterSelectionChanged : ControlEventArg
        {
            public OnFilterSelectionChanged() : base("OnFilterSelectionChanged", null)
            {
            }
        }
        
        /// <summary>
        /// Values are kept in the argument's indexer under "IsEnabled" and "Key" and converted when
        /// they are read.
        /// </summary>
        public class OnQueryMenuItemEnabled : ControlEventArg
        {
            public OnQueryMenuItemEnabled() : base("OnQueryMenuItemEnabled", null) { }

            public bool IsEnabled
            {
                get { return Convert.ToBoolean(this["IsEnabled"]); }
                set { this["IsEnabled"] = value; }
            }

            public string Key
            {
                get { return Convert.ToString(this["Key"]); }
                set { this["Key"] = value; }
            }
        }

        /// <summary>
        /// Raised by LoadDashboardDefinition; a handler sets DefinitionXml and Handled to supply
        /// the XML instead of the business property.
        /// </summary>
        public class LoadingDefinition : ControlEventArg
        {
            public LoadingDefinition() : base("LoadingDefinition", null) { }
            public string DefinitionXml
            {
                get { return Convert.ToString(this["DefinitionXml"]); }
                set { this["DefinitionXml"] = value; }
            }
        }
        
        /// <summary>
        /// Raised from DataLoading with the filters and data source name; a handler may set Handled
        /// and QueryDefinition to supply the definition itself.
        /// </summary>
        public class RefreshingData : ControlEventArg
        {
            public RefreshingData() : base("RefreshingData", null) { }

            public QueryDefinition.IFilters Filters
            {
                get { return this["Filters"] as QueryDefinition.IFilters; }
                set { this["Filters"] = value; }
            }

            public string DataSourceName
            {
                get { return Convert.ToString(this["DataSourceName"]); }
                set { this["DataSourceName"] = value; }
            }

            public QueryDefinition QueryDefinition
            {
                get { return this["QueryDefinition"] as QueryDefinition; }
                set { this["QueryDefinition"] = value; }
            }
        }
    }
}
