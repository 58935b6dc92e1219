/*
 * Hosts a pivot grid inside a ContainerControl that it adds to the host's ControlContainer.
 * Configuration is delegated to ConfigManager, cell and field painting to ColorHelper, and popup
 * menus to PopupMenuHelper. Grid events are translated into the manager's own events: RefreshData
 * when a field is shown or hidden, Drilldown when a cell backed by a single record is
 * double-clicked, and ExportData when the view-details menu item is chosen. GetDimensions and
 * GetMeasures join the grid's fields with their ConfigManager settings, and the event handlers
 * reuse those results.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser.Forms;
using Nortavex.Controls.Pivot.Extensions;
using Nortavex.Controls.Pivot.PivotGrid.Configuration;
using Nortavex.Controls.Pivot.PivotGrid.Helpers;
using MouseButtons = System.Windows.Forms.MouseButtons;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    public class PivotGridControlManager : IDisposable
    {
        #region Static methods

        /// <summary>
        /// The folder names are static properties, so they are shared by every
        /// ExtendPivotGridControl and hold the values localized by the most recently created
        /// manager.
        /// </summary>
        private static ExtendPivotGridControl CreatePivotGridControl(Func<string, string> localizeFunc)
        {
            var strDimensions = localizeFunc.Invoke("Dimensions");
            var strMeasures = localizeFunc.Invoke("Measures");

            ExtendPivotGridControl.DimensionsFolderName = strDimensions;
            ExtendPivotGridControl.MeasuresFolderName = strMeasures;

            return new ExtendPivotGridControl();
        }

        #endregion

        #region Fields

        /// <summary>
        /// Host container that receives ContainerControl at the end of the constructor.
        /// </summary>
        private readonly ControlContainer _container;
        private readonly Func<string, string> _localizeFunc;
        /// <summary>
        /// Stores the loaded settings that GetDimensions and GetMeasures look up by SQL field name.
        /// </summary>
        private readonly ConfigManager _configManager;

        private readonly ExtendPivotGridControl _pivotGridControl;
        private readonly ColorHelper _colorHelper;
        private readonly PopupMenuHelper _popupMenuHelper;

        #endregion

        #region Constructors
        /// <summary>
        /// Throws ArgumentNullException for a null container or localizeFunc. The grid is created
        /// before PopupMenuHelper because the helper is bound to it. InitializeHelper runs before
        /// the grid is placed in the container. The finished container is handed to the host last.
        /// </summary>
        public PivotGridControlManager(ControlContainer container, Func<string, string> localizeFunc)
        {
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }
            if (localizeFunc == null)
            {
                throw new ArgumentNullException("localizeFunc");
            }

            _container = container;
            _localizeFunc = localizeFunc;

            // Helpers
            _colorHelper = new ColorHelper();

            _configManager = new ConfigManager();

            // Создаём PivotGrid и другие контейнер-контроллы, которые нам нужны
            _pivotGridControl = CreatePivotGridControl(localizeFunc);
            _popupMenuHelper = new PopupMenuHelper(_pivotGridControl, localizeFunc);

            ContainerControl = new ContainerControl();


            // Делаем инициализацию всех "частей"
            InitializeHelper.InitAll(_pivotGridControl, _colorHelper);

            // Контроллы в контейнер контроллы
            ContainerControl.Controls.AddRange(new System.Windows.Forms.Control[]
            {
                _pivotGridControl,
            });


            #region PivotGrid events connection

            // Each grid event is routed either to a helper or to one of this manager's public
            // events.
            _pivotGridControl.PopupMenuShowing += OnPivotGridControlPopupMenuShowing;
            _pivotGridControl.CellDoubleClick += OnPivotGridControlCellDoubleClick;
            _pivotGridControl.CustomFieldSort += OnPivotGridControlCustomFieldSort;
            _pivotGridControl.CustomDrawFieldValue += OnPivotGridControlCustomDrawFieldValue;
            _pivotGridControl.CustomDrawCell += OnPivotGridControlCustomDrawCell;
            _pivotGridControl.FieldVisibleChanged += OnPivotGridControlFieldVisibleChanged;

            #endregion

            #region Main container connection

            _container.AddBox(ContainerControl);

            #endregion
        }
        #endregion

        #region Public event and methods    
        public event EventHandler<ShowPopupEventArgs> ShowContextMenu;
        public event EventHandler<ExportDataEventArgs> ExportData;
        public event EventHandler<DrilldownEventArgs> Drilldown;
        public event EventHandler<EventArgs> RefreshData;

        /// <summary>
        /// Dispose sets this to null.
        /// </summary>
        public ContainerControl ContainerControl { get; private set; }

        /// <summary>
        /// Set-only; disabling the container also disables the grid it contains.
        /// </summary>
        public bool IsReadOnly
        {
            set
            {
                ContainerControl.Enabled = !value;
            }
        }

        public bool Visible
        {
            get { return ContainerControl.Visible; }
            set { ContainerControl.Visible = value; }
        }

        /// <summary>
        /// Loads field and layout settings from XML into both the grid and _configManager, using
        /// _localizeFunc for captions.
        /// </summary>
        public void InitializeViaXml(string xml)
        {
            _configManager.LoadSettings(_pivotGridControl, xml, _localizeFunc);
        }

        /// <summary>
        /// Disposing the container also disposes its child grid. Setting the property to null makes
        /// a second call do nothing.
        /// </summary>
        public void Dispose()
        {
            if (ContainerControl != null)
            {
                ContainerControl.Dispose();
                ContainerControl = null;
            }
        }

        public DataTable GetDataTableForExcelExport()
        {
            return ExportHelper.GetDataTableForExcelExport(this, _pivotGridControl);
        }

        /// <summary>
        /// Dimensions are fields whose AllowedAreas is anything other than exactly DataArea. The
        /// query is deferred, so each enumeration reads the grid fields and ConfigManager again.
        /// </summary>
        public IEnumerable<DimensionSetting> GetDimensions(bool onlyVisible = false)
        {
            var fields = _pivotGridControl.Fields.Cast<DevExpress.XtraPivotGrid.PivotGridField>()
                .Where(field => !(field.AllowedAreas == DevExpress.XtraPivotGrid.PivotGridAllowedAreas.DataArea));
            if (onlyVisible)
            {
                fields = fields.Where(x => x.Visible);
            }

            // Each field is paired with its ConfigManager setting through the SQL name taken from
            // the field. The setting supplies Name, formatting and BrowseGuid, while the grid
            // supplies caption, position and visibility. Any area other than ColumnArea is
            // reported as DimensionArea.Row.
            return fields
                .Select(field => new
                {
                    Field = field,
                    Settings = _configManager.GetDimensionFieldSettingByFieldName(field.GetDimensionSqlFieldName()),
                })
                .Select(fieldSetting => new DimensionSetting
                {
                    AreaIndex = fieldSetting.Field.AreaIndex,
                    TranslationFormat = fieldSetting.Settings.TranslationFormat,
                    SpecialFormatter = fieldSetting.Settings.SpecialFormatter,
                    Name = fieldSetting.Settings.SqlFieldName,
                    Caption = fieldSetting.Field.Caption,
                    FieldName = fieldSetting.Field.FieldName,
                    Visible = fieldSetting.Field.Visible,
                    BrowseGuid = fieldSetting.Settings.BrowseGuid,
                    DimensionArea = fieldSetting.Field.Area == DevExpress.XtraPivotGrid.PivotArea.ColumnArea ? DimensionArea.Column : DimensionArea.Row,
                });
        }

        /// <summary>
        /// Measures are exactly the fields restricted to DataArea, so together with GetDimensions
        /// every field lands in one of the two lists. The query is deferred in the same way.
        /// </summary>
        public IEnumerable<MeasureSetting> GetMeasures(bool onlyVisible = false)
        {
            var fields = _pivotGridControl.Fields.Cast<DevExpress.XtraPivotGrid.PivotGridField>()
                .Where(field => field.AllowedAreas == DevExpress.XtraPivotGrid.PivotGridAllowedAreas.DataArea);
            if (onlyVisible)
            {
                fields = fields.Where(x => x.Visible);
            }

            return fields
                .Select(field => new
                {
                    Field = field,
                    Settings = _configManager.GetMeasureFieldSettingByFieldName(field.GetMeasureSqlFieldName()),
                })
                .Select(fieldSetting => new MeasureSetting
                {
                    AreaIndex = fieldSetting.Field.AreaIndex,
                    Formula = fieldSetting.Settings.Formula,
                    Name = fieldSetting.Settings.SqlFieldName,
                    Caption = fieldSetting.Field.Caption,
                    Visible = fieldSetting.Field.Visible,
                });
        }

        public PivotControllerSettings GetPivotControlSettings()
        {
            return _configManager.GetControllerSettings();
        }

        /// <summary>
        /// Serializes the grid's current user-adjustable state through ConfigManager;
        /// SetUserSettings applies such a string and ResetUserSettings reverts it.
        /// </summary>
        public string GetUserSettings()
        {
            return _configManager.GetUserSettings(_pivotGridControl);
        }

        public void SetDataSource(DataTable table)
        {
            _pivotGridControl.DataSource = table;
        }

        public void ResetUserSettings()
        {
            _configManager.ResetUserSettings(_pivotGridControl);
        }

        /// <summary>
        /// BeginUpdate and EndUpdate stop the grid from redrawing between the location change and
        /// the size change, so it repaints once.
        /// </summary>
        public void Resize(Point position, Size size)
        {
            _pivotGridControl.BeginUpdate();
            ContainerControl.Location = position;
            ContainerControl.Size = size;
            _pivotGridControl.EndUpdate();
        }

        public void SetUserSettings(string xmlSettings)
        {
            _configManager.SetUserSettings(_pivotGridControl, xmlSettings, _colorHelper);
        }
        #endregion

        #region Protected methods
        /// <summary>
        /// Copying the delegate to a local keeps the null check and the call on the same subscriber
        /// list. The other On* raisers use the same pattern.
        /// </summary>
        protected virtual void OnShowContextMenu(List<KeyValuePair<string, string>> items)
        {
            var e = new ShowPopupEventArgs
            {
                Items = items,
            };

            var handler = ShowContextMenu;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        protected virtual void OnRefreshData()
        {
            var handler = RefreshData;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        protected virtual void OnDrilldown(DrilldownEventArgs e)
        {
            var handler = Drilldown;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        protected virtual void OnExportData(ExportDataEventArgs e)
        {
            var handler = ExportData;
            if (handler != null)
            {
                handler(this, e);
            }
        }
        #endregion

        #region Event handlers

        /// <summary>
        /// Showing or hiding any field changes which dimensions are visible, so the host is asked
        /// to reload data.
        /// </summary>
        private void OnPivotGridControlFieldVisibleChanged(object sender, DevExpress.XtraPivotGrid.PivotFieldEventArgs e)
        {
            OnRefreshData();
        }

        /// <summary>
        /// All dimensions, hidden ones included, are passed so the helper can build the menu.
        /// OnViewDetailsMenuClick is the callback for the chosen dimension key.
        /// </summary>
        private void OnPivotGridControlPopupMenuShowing(object sender, DevExpress.XtraPivotGrid.PopupMenuShowingEventArgs e)
        {
            _popupMenuHelper.OnPivotGridControlPopupMenuShowing(GetDimensions(false), e, OnViewDetailsMenuClick);
        }

        /// <summary>
        /// Collects the selected cells' data for the dimension key through ExportHelper and
        /// forwards it unchanged as ExportData.
        /// </summary>
        private void OnViewDetailsMenuClick(string dimensionKey)
        {
            var selectedDataForExport = ExportHelper.GetSelectedDataForExport(dimensionKey, this, _pivotGridControl);

            OnExportData(new ExportDataEventArgs
            {
                Items = selectedDataForExport.Items,
                BrowseGuid = selectedDataForExport.BrowseGuid,
                Caption = selectedDataForExport.Caption,
            });
        }

        /// <summary>
        /// Drilldown fires only when the double-clicked cell is backed by exactly one underlying
        /// record; cells with zero or several records are ignored.
        /// </summary>
        private void OnPivotGridControlCellDoubleClick(object sender, DevExpress.XtraPivotGrid.PivotCellEventArgs e)
        {
            var dataSource = e.CreateDrillDownDataSource();
            if (dataSource.RowCount != 1)
            {
                return;
            }

            var settings = GetDimensions(true);

            var firstRow = dataSource[0];

            // Keys are the visible dimensions' SQL names, and each value is read from the record
            // column of that name. Two dimensions with the same Name would make ToDictionary throw
            // ArgumentException.
            var values = settings.ToDictionary(dimension => dimension.Name, dimension => firstRow[dimension.Name]);
            OnDrilldown(new DrilldownEventArgs(values));
        }

        private void OnPivotGridControlCustomFieldSort(object sender, DevExpress.XtraPivotGrid.PivotGridCustomFieldSortEventArgs e)
        {
            var value1 = e.Value1;
            var value2 = e.Value2;

            // When sorting on the data source, the values are re-read from the underlying list
            // column named by GetNameForFormatRules, so the order follows the raw data rather than
            // the displayed field values.
            if (e.SortLocation == DevExpress.XtraPivotGrid.PivotSortLocation.DataSource)
            {
                value1 = e.GetListSourceColumnValue(e.ListSourceRowIndex1, e.Field.GetNameForFormatRules());
                value2 = e.GetListSourceColumnValue(e.ListSourceRowIndex2, e.Field.GetNameForFormatRules());
            }

            // Comparer.Default places null before any value and compares others through
            // IComparable. Setting Handled makes the grid use this result instead of its own
            // comparison.
            e.Result = System.Collections.Comparer.Default.Compare(value1, value2);
            e.Handled = true;
        }

        /// <summary>
        /// Both custom-draw events are passed straight to ColorHelper, which receives the grid so
        /// it can resolve fields and colors.
        /// </summary>
        private void OnPivotGridControlCustomDrawFieldValue(object sender, DevExpress.XtraPivotGrid.PivotCustomDrawFieldValueEventArgs e)
        {
            _colorHelper.CustomDrawFieldValue(_pivotGridControl, e);
        }

        private void OnPivotGridControlCustomDrawCell(object sender, DevExpress.XtraPivotGrid.PivotCustomDrawCellEventArgs e)
        {
            _colorHelper.CustomDrawCell(_pivotGridControl, e);
        }

        private void OnPivotGridControlMouseUp(object sender, MouseEventArgs mouseEventArgs)
        {
            if (mouseEventArgs.Button != MouseButtons.Right)
            {
                return;
            }

            var hitInfo = _pivotGridControl.CalcHitInfo(mouseEventArgs.Location);
            if (hitInfo.HitTest != DevExpress.XtraPivotGrid.PivotGridHitTest.Cell)
            {
                return;
            }

            var dimensionsNames = GetDimensions()
                .ToDictionary(x => x.Name, x => x);

            var items = _pivotGridControl.Fields.Cast<DevExpress.XtraPivotGrid.PivotGridField>()
                .Where(x => x.Area == DevExpress.XtraPivotGrid.PivotArea.RowArea && x.Visible)
                .Where(x => !string.IsNullOrEmpty(dimensionsNames[x.GetDimensionSqlFieldName()].BrowseGuid))
                .Select(x => new KeyValuePair<string, string>(x.GetDimensionSqlFieldName(), x.Caption))
                .ToList();

            OnShowContextMenu(items);
        }
        #endregion
    }
}
