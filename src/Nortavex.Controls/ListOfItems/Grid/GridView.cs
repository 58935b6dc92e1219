/*
 * Wraps a DevExpress grid view in host controls and adds a ribbon of menu actions whose status bar
 * shows one removable button per column filter. When a server-side controller is set, filtering,
 * sorting, searching and scrolling become server requests instead of local work. Column filters
 * are kept per field in gridColumnFilters: modal dialogs chosen by filter kind create them, the
 * status bar shows them, layouts save them, and every RefreshData call sends them. Control must
 * run before InitControls and InitAutoupdate, because both use host. Around each model change,
 * server handlers are detached and reattached, multi-selection is restored by row key, and
 * autoupdate starts with row hashes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Helpers;
using Nortavex.Controls.MenuActions;
using Nortavex.Controls.Preview;
using Nortavex.Controls.Scheduler;
using Nortavex.Controls.Style;
using Nortavex.Utils;
using DevExpress.Data;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Navigation;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Localization;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
	internal class GridView : ListViewBase<DevExpress.XtraGrid.Views.Grid.GridView>, IGridView
	{
		private readonly IInteractiveContext interactiveContext;
		private readonly IResourceManager resourceManager;
		private readonly ISkin skin;

		/// <summary>
		/// Created lazily by the Control getter. InitControls places the ribbon and status bar on
		/// it, InitAutoupdate subscribes to its disposal, and the autoupdate callbacks marshal onto
		/// its thread.
		/// </summary>
		private UserControl host;
		private ContainerControl containerControl;
		private IListViewMenuActionsController actionsController;
		private MenuActionsControl menuActionsControl;
		/// <summary>
		/// Starts empty. InitMenuActions and SaveLayout replace it with the controller's stored
		/// layout, and RefreshMenuItems applies a copy of it on every refresh.
		/// </summary>
		private MenuActionsCustomizationLayout menuActionsCustomizationLayout = new MenuActionsCustomizationLayout();
		/// <summary>
		/// Holds the names of rules created by AddFormatRule. Layout save and restore keep only
		/// these rules in View.FormatRules.
		/// </summary>
		private readonly HashSet<string> formatRulesNames = new HashSet<string>();
		private string rowKeyFieldName;
		/// <summary>
		/// Row key values captured by OnBeforeSetModel, so that OnAfterSetModel can reselect the
		/// same records in the new model.
		/// </summary>
		private ICollection<object> selectedKeyValues;
		private MenuActionsPageInfo page;
		private IItemAutoupdateController autoupdateController;
		private IGridServerSideController serverSideController;
		/// <summary>
		/// The last seen count of sorted columns. OnViewLayout compares against it to detect that
		/// sorting was cleared.
		/// </summary>
		private int sortedColumnsCount;
		/// <summary>
		/// A guard shared by RefreshData and MoreRows. While it is true, new calls return at once
		/// and are not queued.
		/// </summary>
		private bool isDataRefreshing;
		/// <summary>
		/// Assigned only by InitServerSideFilter. The popup-menu and mouse-up handlers use it to
		/// block sorting on fields the server cannot sort.
		/// </summary>
		private HashSet<string> sortableFieldNames;
		private BarAndDockingController barAndDockingController;

		/// <summary>
		/// Maps a field name to its filters. OnViewTopRowChanged does not change it, but the
		/// status-bar remove button drops a key once its list becomes empty, so Any() means at
		/// least one filter exists.
		/// </summary>
		private readonly IDictionary<string, List<BaseGridColumnFilter>> gridColumnFilters =
			new Dictionary<string, List<BaseGridColumnFilter>>();

		public GridView(IViewStyleManager<DevExpress.XtraGrid.Views.Grid.GridView> viewStyleManager,
			IInteractiveContext interactiveContext, IResourceManager resourceManager, ISkin skin) :
			base(viewStyleManager)
		{
			this.interactiveContext = interactiveContext;
			this.interactiveContext.SetComponent(this);
			this.resourceManager = resourceManager;
			this.skin = skin;
		}

		#region IViewControl members

		public override Control Control
		{
			get
			{
				// The host is built only once, so later calls return the same instance and the
				// grid is never parented twice.
				if (host != null)
				{
					return host;
				}
				host = new UserControl();

				// The container sits between the host and the grid. GetContainerControl hands this
				// container out, while InitControls adds the ribbon and status bar directly to the
				// host.
				containerControl = new UserControl();
				containerControl.Dock = DockStyle.Fill;
				containerControl.Parent = host;

				var control = base.Control;
				control.Dock = DockStyle.Fill;
				control.Parent = containerControl;

				return host;
			}
		}

		#endregion

		#region IListView members

		public ContainerControl GetContainerControl(IGridContainerHost host)
		{
			// The local handlers capture the parameter host, which shadows the field of the same
			// name. Each call adds a new pair of subscriptions.
			async void OnFocusedRowObjectChanged(object s, FocusedRowObjectChangedEventArgs e)
			{
				await interactiveContext.ExecuteAsInteractiveAsync(async i =>
				{
					await host.ChangeFocusedItem(i, View.GetFocusedRow());
				});
			}

			async void OnFocusedRowChanged(object s, FocusedRowChangedEventArgs e)
			{
				// Only negative handles, such as group rows or no focused row, pass here. Data
				// rows reach the host through FocusedRowObjectChanged.
				if (e.FocusedRowHandle >= 0)
				{
					return;
				}
				await interactiveContext.ExecuteAsInteractiveAsync(async i =>
				{
					await host.ChangeFocusedItem(i, View.GetFocusedRow());
				});
			}

			View.FocusedRowObjectChanged += OnFocusedRowObjectChanged;
			View.FocusedRowChanged += OnFocusedRowChanged;

			return containerControl;
		}

		public override bool TryRestoreLayoutFromStream(Stream stream)
		{
			// The start position is remembered so that the old-format branch can read the stream
			// again from its beginning.
			var streamStartPosition = stream.Position;
			// разбор xml
			string text = null;
			// leaveOpen is true, so disposing the reader leaves the caller's stream open for the
			// re-read below.
			using (var reader = new StreamReader(stream, Encoding.UTF8, true, 1024, true))
			{
				text = reader.ReadToEnd();
			}
			// десериализация настроек
			GridViewLayoutUserSettings settings;
			try
			{
				// Any deserialization failure is treated as the old format, which is plain grid
				// layout XML with no filters.
				settings = text.Deserialize<GridViewLayoutUserSettings>();
			}
			catch
			{
				settings = null;
			}
			// старый формат
			bool result = false;
			if (settings == null)
			{
				stream.Position = streamStartPosition;
				result = base.TryRestoreLayoutFromStream(stream);
			}
			else
			{
				// In the new format the grid layout XML is embedded as a string. It is re-encoded
				// as UTF-8 so the base class can read it.
				using (var memoryStream = new MemoryStream(Encoding.UTF8.GetBytes(settings.GridLayoutXml)))
				{
					result = base.TryRestoreLayoutFromStream(memoryStream);
				}
				
				// обработка настроек фильтров колонок
				if (gridColumnFilters.Count > 0)
				{
					// Filters from an earlier restore are dropped, so the restored set replaces
					// them instead of merging with them.
					gridColumnFilters.Clear();
				}

				// Filters are grouped by field. For example, two filters on "Amount" and one on
				// "Date" give two keys, with lists of 2 and 1.
				var gridColumnDictionaries = settings.Filters.ToLookup(i => i.FieldName);

				foreach (var gridColumnDictionary in gridColumnDictionaries)
				{
					gridColumnFilters.Add(gridColumnDictionary.Key, gridColumnDictionary.ToList());
				}
			}
			

			// обработка внутренних правил отформатирования
			if (result)
			{
				// After a successful restore, only rules whose names are in formatRulesNames and
				// that are still found on the view survive. Clear removes every other rule.
				var rules = new List<GridFormatRule>();
				if (formatRulesNames.IsEmpty() == false)
				{
					foreach (var name in formatRulesNames)
					{
						var rule = View.FormatRules[name];
						if (rule != null)
						{
							rules.Add(rule);
						}
					}
				}

				View.FormatRules.Clear();

				if (rules.IsEmpty() == false)
				{
					View.FormatRules.AddRange(rules);
				}
			}

			return result;
		}

		public override void SaveLayoutToStream(Stream stream)
		{
			// Without a view, the base format is written without the settings wrapper, so no
			// column filters are saved.
			if (View == null)
			{
				base.SaveLayoutToStream(stream);
				return;
			}
			
			// получение и удаление внутренних обработчиков
			var rules = new List<GridFormatRule>();
			// Internal rules are taken out, and Clear then drops any remaining rules, so the saved
			// grid XML contains no format rules at all.
			if (formatRulesNames.IsEmpty() == false)
			{
				foreach (var name in formatRulesNames)
				{
					var rule = View.FormatRules[name];
					if (rule != null)
					{
						rules.Add(rule);
                            View.FormatRules.Remove(rule);
					}
				}
			}
			View.FormatRules.Clear();

			// запись лейаута в строку
			var settings = new GridViewLayoutUserSettings
			{
				Filters = gridColumnFilters.Values.SelectMany(i => i).ToList()
			};
			using (var memoryStream = new MemoryStream())
			{
				// The base layout is written to a temporary stream and read back as text so it can
				// be embedded in the settings.
				base.SaveLayoutToStream(memoryStream);
				memoryStream.Position = 0;
				using (var sReader = new StreamReader(memoryStream, Encoding.UTF8))
				{
					settings.GridLayoutXml = sReader.ReadToEnd();
				}
			}

			// Disposing the writer also closes the caller's stream.
			using (var streamWriter = new StreamWriter(stream, Encoding.UTF8))
			{
				streamWriter.Write(settings.Serialize(false));
			}

			// восстановление внутренних обработчиков
			if (rules.IsEmpty() == false)
			{
				View.FormatRules.AddRange(rules);
			}
		}

		public void AddRowCellClickAction(string fieldName, Action<MouseButtons, int, DataRow> action)
		{
			if (View == null)
			{
				throw new ArgumentNullException("View");
			}

			if (action == null)
			{
				throw new ArgumentNullException("action");
			}

			// Each call adds a separate handler. An empty fieldName makes the action fire for
			// clicks in every column.
			View.RowCellClick += (s, e) =>
			{
				if (!fieldName.IsEmpty())
				{
					// Unbound columns are matched by the name that GetUnboundColumnFieldName
					// returns, with the column's FieldName as the fallback.
					var name = GetUnboundColumnFieldName(e.Column);
					if (name.IsEmpty())
					{
						name = e.Column.FieldName;
					}

					if (name != fieldName)
					{
						return;
					}
				}

				// For rows that are not data rows, such as group rows, the DataRow passed to the
				// action can be null.
				var dataRow = View.GetDataRow(e.RowHandle);
				action.Invoke(e.Button, e.Clicks, dataRow);
			};
		}

		public void AddFormatRule(AddFormatRuleInfo info)
		{
			if (View == null)
			{
				throw new ArgumentNullException("View");
			}

			if (info == null)
			{
				throw new ArgumentNullException("info");
			}

			var rule = new GridFormatRule();
			// The suffix grows with the set. With two names already stored, field "Amount" and
			// predefined name "Red" give "Amount-Red-3", which keeps each new name distinct.
			rule.Name = $"{info.FieldName}-{info.PredefinedName}-{formatRulesNames.Count + 1}";
			formatRulesNames.Add(rule.Name);
			rule.Column = View.Columns[info.FieldName];
			rule.ApplyToRow = info.ApplyToRow;
			var ruleExpression = new FormatConditionRuleExpression();
			ruleExpression.PredefinedName = info.PredefinedName;
			ruleExpression.Expression = info.Expression;
			rule.Rule = ruleExpression;
			View.FormatRules.Add(rule);
		}

		#endregion

		public void DisableGrouping()
		{
			View.OptionsView.ShowGroupPanel = false;
			// Only the columns visible now lose grouping. Hidden columns keep their AllowGroup
			// setting.
			foreach (GridColumn col in View.VisibleColumns)
			{
				col.OptionsColumn.AllowGroup = DevExpress.Utils.DefaultBoolean.False;
			}

			// Strips the group-by-box and group-by-column commands from the grid's context menus,
			// leaving every other menu item in place.
			View.PopupMenuShowing += (s, e) =>
			{
				if (e.Menu.Items.IsEmpty())
				{
					return;
				}

				var removingItemIds = new GridStringId[] { GridStringId.MenuColumnGroupBox, GridStringId.MenuColumnGroup };
				var removingItems = e.Menu.Items
					.Where(i => removingItemIds.Contains((GridStringId) i.Tag))
					.ToList();

				if (removingItems.IsEmpty())
				{
					return;
				}

				foreach (var removingItem in removingItems)
				{
					e.Menu.Items.Remove(removingItem);
				}
			};
		}

		protected override void InitView()
		{
			base.InitView();

			// Grouped columns stay visible as normal columns in addition to forming groups.
			View.OptionsView.ShowGroupedColumns = true;
			View.OptionsFilter.AllowAutoFilterConditionChange = DevExpress.Utils.DefaultBoolean.True;
		}

		public void SetMultiSelection(bool value)
		{
			View.OptionsSelection.MultiSelect = value;
		}

		public IEnumerable<object> GetSelected()
		{
			var select = View.GetSelectedRows();
			if (select == null)
			{
				return null;
			}

			// Evaluated lazily, so rows are read only when the caller enumerates the result.
			return select.Select(i => View.GetRow(i));
		}

		public void InitControls()
		{
			menuActionsControl = new MenuActionsControl();
			menuActionsControl.AllowMinimizeRibbon = false;
			menuActionsControl.RibbonStyle = RibbonControlStyle.Office2019;
			menuActionsControl.ShowApplicationButton = DefaultBoolean.False;
			menuActionsControl.ToolbarLocation = RibbonQuickAccessToolbarLocation.Hidden;
			menuActionsControl.CommandLayout = CommandLayout.Simplified;
			menuActionsControl.ShowExpandCollapseButton = DefaultBoolean.False;
			// host must already exist, so the Control getter has to run before this method.
			menuActionsControl.Parent = host;
			menuActionsControl.Init(interactiveContext);

			var statusBar = new RibbonStatusBar();
			statusBar.Ribbon = menuActionsControl;
			statusBar.Parent = host;
			
			// The status bar is shown only when filters exist, for example filters restored from a
			// saved layout.
			menuActionsControl.StatusBar.Visible = gridColumnFilters.Any();
			
			// A dedicated controller gives the ribbon a fixed skin that ignores the application
			// default. OnHostDisposed disposes it, but that handler is attached only by
			// InitAutoupdate.
			barAndDockingController = new BarAndDockingController();
			menuActionsControl.Controller = barAndDockingController;
		    barAndDockingController.LookAndFeel.Style = LookAndFeelStyle.WindowsXP;
            barAndDockingController.LookAndFeel.SkinName = "Office 2013";
            barAndDockingController.LookAndFeel.UseDefaultLookAndFeel = false;

			var removeIcon = skin.ControlSkin.GetTagCrossButtonImage();
			var removeIconHover = skin.ControlSkin.GetTagCrossHoverButtonImage();

			// Custom drawing applies only to check-drop-down buttons, which are the filter buttons
			// from GetFilterBarItem. All other items are drawn normally.
			menuActionsControl.CustomDrawItem += (s, e) =>
			{
				const int leftPadding = 5;
				// Both rectangles are 5 pixels narrower than the item, leaving a gap between
				// neighbouring filter buttons.
				var dropDownBounds = new Rectangle(e.DropDownBounds.Location,
					new Size(e.DropDownBounds.Width - leftPadding, e.DropDownBounds.Height));
				var bounds = new Rectangle(e.Bounds.Location, new Size(e.Bounds.Width - leftPadding, e.Bounds.Height));
				if (!(e.RibbonItemInfo?.Item is BarButtonItemLink link) || !link.CanPressDropDownButton)
				{
					return;
				}

				var hitPoint = e.RibbonItemInfo.ViewInfo.HotObject.HitPoint;
				var color = new Color();
				// When the pointer is not over the button, the fill shows the state: the checked
				// color for an enabled filter and the base color for a disabled one.
				if (hitPoint.IsEmpty || !bounds.Contains(hitPoint))
				{
					color = e.RibbonItemInfo.Item.IsChecked
						? skin.ControlSkin.BarCheckedFillColor
						: skin.ControlSkin.BaseColor;
					e.Cache.FillRectangle(color, bounds);
				}
				else
				{
					// When the pointer is over the button, it gets a base fill, a border and a
					// divider at the left edge of the drop-down part.
					color = skin.ControlSkin.BaseColor;
					e.Cache.FillRectangle(color, bounds);
					var borderPen = e.Cache.GetPen(skin.ControlSkin.BarCheckedFillColor);
					e.Cache.DrawRectangle(borderPen, bounds);
					e.Cache.DrawLine(borderPen, new Point(dropDownBounds.X, dropDownBounds.Y),
						new Point(dropDownBounds.X, dropDownBounds.Y + dropDownBounds.Height));
				}

				// The cross icon is placed from the drop-down height alone. With a height of 24, y
				// is 24 - 16 - 1 = 7.
				var imageSize = new Size(10, 16);
				// The hover icon appears only over the drop-down part, because clicking there
				// removes the filter.
				var isHover = !hitPoint.IsEmpty && dropDownBounds.Contains(hitPoint);
				e.Cache.DrawImage(
					isHover ? removeIconHover : removeIcon,
					new Rectangle(new Point(dropDownBounds.Location.X, dropDownBounds.Height - imageSize.Height - 1),
						imageSize));

				e.DrawText();
				e.DrawGlyph();
				e.Handled = true;
			};

			// On load, if filters or sorting were restored from the layout, the server data is
			// reloaded to match them.
			host.Load += async (s, e) =>
			{
				RefreshMenuItems();

				if (this.serverSideController != null)
				{
					if (gridColumnFilters.Count > 0 || this.GetSortedColumns().IsEmpty() == false)
					{
						await RefreshData();
					}
				}
			};

			// Menu pages depend on the selected rows, so they are rebuilt whenever selection or
			// focus changes.
			View.SelectionChanged += (s, e) =>
			{
				RefreshMenuItems();
			};

			View.FocusedRowChanged += (s, e) =>
			{
				RefreshMenuItems();
			};
		}

		public void InitMenuActions(IListViewMenuActionsController actionsController)
		{
			// Does nothing without a live host. actionsController then stays null, and
			// RefreshMenuItems shows only the fixed page.
			if (host == null || host.IsDisposed)
			{
				return;
			}
			this.actionsController = actionsController;

			menuActionsCustomizationLayout = this.actionsController.LoadLayout();

			menuActionsControl.AllowCustomization = true;
			menuActionsControl.OptionsCustomizationForm.AllowEditBarItemPopups = false;
			menuActionsControl.OptionsCustomizationForm.AllowLinkCustomization = false;
			menuActionsControl.OptionsCustomizationForm.AllowBarSubItems = false;
			var fullCollapseInfo = new CaptionInfo
			{
				Text = resourceManager.GetLocalizableText("CollapseAll"),
				Image = resourceManager.GetPicture("collapseall", new Size(16, 16))
			};

			var fullExpandInfo = new CaptionInfo
			{
				Text = resourceManager.GetLocalizableText("ExpandAll"),
				Image = resourceManager.GetPicture("expandall", new Size(16, 16))
			};

			var collapseInfo = new CaptionInfo
			{
				Text = resourceManager.GetLocalizableText("CollapseNode"),
				Image = resourceManager.GetPicture("collapse", new Size(16, 16))
			};

			var expandInfo = new CaptionInfo
			{
				Text = resourceManager.GetLocalizableText("ExpandNode"),
				Image = resourceManager.GetPicture("expand", new Size(16, 16))
			};

			menuActionsControl.CustomizationFormShowing += (s, e) =>
			{
				// The customization form saves through SaveLayout, which persists the layout and
				// reapplies the menus.
				e.CustomizationForm = new MenuActionsCustomizationForm(menuActionsControl, SaveLayout, fullCollapseInfo,
					fullExpandInfo, collapseInfo, expandInfo);
			};
		}

		public void SetRowKeyFieldName(string rowKeyFieldName)
		{
			this.rowKeyFieldName = rowKeyFieldName;
		}

		public void AddMenuActions(MenuActionsPageInfo page)
		{
			this.page = page;
		}

		public void InitAutoupdate(IItemAutoupdateController autoupdateController)
		{
			// Autoupdate identifies rows by this key field, so the key must be set first. An empty
			// name also throws.
			if (rowKeyFieldName.IsEmpty())
			{
				throw new ArgumentNullException("rowKeyFieldName");
			}

			this.autoupdateController = autoupdateController;
			// Stops autoupdate and disposes the bar controller when the host goes away. host must
			// already exist.
			this.host.Disposed += this.OnHostDisposed;
		}

		public void InitServerSideFilter(IGridServerSideController serverSideController)
		{
			this.serverSideController = serverSideController;
			View.OptionsFind.FindMode = FindMode.FindClick;
			View.OptionsFind.AllowMruItems = false;
			// Emptying the popup list, disabling the filter editor and zero popup row counts stop
			// local filtering. Column filters then come only from the dialogs opened in
			// OnViewMouseUp.
			View.ShowFilterPopupListBox += (s, e) =>
			{
				e.ComboBox.Items.Clear();
			};
			View.OptionsFilter.AllowFilterEditor = false;
			View.OptionsFilter.ColumnFilterPopupMaxRecordsCount = 0;
			View.OptionsFilter.ColumnFilterPopupRowCount = 0;
			View.OptionsMenu.ShowAutoFilterRowItem = false;
			var filterableFieldNames =
				serverSideController.GetFilterableFieldNames()?.ToHashSet() ?? new HashSet<string>();

			sortableFieldNames =
				serverSideController.GetSortableFieldNames()?.ToHashSet() ?? new HashSet<string>();
			// Unbound object columns are matched by FieldNameSortGroup. Columns the server cannot
			// filter lose their filter button.
			foreach (GridColumn column in View.Columns)
			{
				var fieldName = column.FieldName;
				if (column.UnboundType == UnboundColumnType.Object)
				{
					fieldName = column.FieldNameSortGroup;
				}
				if (filterableFieldNames.Contains(fieldName))
				{
					column.OptionsFilter.FilterPopupMode = FilterPopupMode.List;
				}
				else
				{
					column.OptionsFilter.AllowFilter = false;
				}
			}

			// Removing the handler before adding it keeps a single MouseUp subscription if this
			// method runs more than once.
			View.MouseUp -= OnViewMouseUp;
			View.MouseUp += OnViewMouseUp;

			// Every row stays visible locally, because filtering is left to the server.
			View.CustomRowFilter += (object sender, RowFilterEventArgs e) =>
			{
				// Для строки показывать все.
				e.Visible = true;
				e.Handled = true;
			};

			// In column header menus, the sort commands are removed for fields the server cannot
			// sort.
			View.PopupMenuShowing += (s, e) =>
			{
				if (e.HitInfo.HitTest != GridHitTest.Column)
				{
					return;
				}

				var fieldName = e.HitInfo.Column.FieldName;
				if (e.HitInfo.Column.UnboundType == UnboundColumnType.Object)
				{
					fieldName = e.HitInfo.Column.FieldNameSortGroup;
				}
				if (sortableFieldNames.Contains(fieldName))
				{
					return;
				}
				e.Menu.Remove(GridStringId.MenuColumnSortAscending);
				e.Menu.Remove(GridStringId.MenuColumnSortDescending);
			};

			this.View.TopRowChanged += OnViewTopRowChanged;
		}

		private async void OnViewTopRowChanged(object sender, EventArgs e)
		{
			var viewInfo = View.GetViewInfo() as GridViewInfo;
			// More rows are fetched only when the last visible row reaches the end of the loaded
			// rows. With TopItemCount 100, data index 98 returns and index 99 triggers a fetch.
			if (View.GetDataSourceRowIndex(viewInfo.RowsInfo.Last().RowHandle) < serverSideController.TopItemCount - 1)
			{
				return;
			}

			var currentTopRowIndex = this.View.TopRowIndex;

			// The handler is detached while rows load, so restoring the top row index does not
			// start another fetch. The saved index keeps the scroll position.
			this.View.TopRowChanged -= this.OnViewTopRowChanged;
			View.BeginUpdate();

			try
			{
				await MoreRows();
			}
			finally
			{
				this.View.TopRowIndex = currentTopRowIndex;
				this.View.TopRowChanged += this.OnViewTopRowChanged;
				View.EndUpdate();
			}
		}

		private async void OnViewLayout(object sender, EventArgs e)
		{
			// Acts only when the sorted column count changes. A refresh happens only when sorting
			// is fully cleared, because OnViewStartSorting skips the zero case.
			if (this.sortedColumnsCount == View.SortedColumns.Count)
			{
				return;
			}
			this.sortedColumnsCount = View.SortedColumns.Count;

			if (this.sortedColumnsCount == 0)
			{
				await RefreshData();
			}
		}

		private async void OnViewStartSorting(object sender, EventArgs e)
		{
			// Detached during the refresh, so sorting caused by the reload does not call this
			// handler again.
			View.StartSorting -= OnViewStartSorting;
			try
			{
				if (View.SortedColumns.Count == 0)
				{
					return;
				}

				await RefreshData();
			}
			finally
			{
				View.StartSorting += OnViewStartSorting;
			}
		}

		protected override void OnBeforeSetModel()
		{
			// Server handlers are detached so the model swap does not start refreshes.
			// OnAfterSetModel attaches them again.
			if (this.serverSideController != null)
			{
				View.ColumnFilterChanged -= OnViewColumnFilterChanged;
				View.StartSorting -= OnViewStartSorting;
				View.Layout -= OnViewLayout;
			}

			if (View.OptionsSelection.MultiSelect == false)
			{
				base.OnBeforeSetModel();
				return;
			}

			if (rowKeyFieldName.IsEmpty())
			{
				return;
			}

			// Saves the key values of the selected rows. Rows without a DataRow, such as group
			// rows, are skipped.
			selectedKeyValues =
				View.GetSelectedRows()
					.Select(i => View.GetDataRow(i))
					.Where(r => r != null)
					.Select(r => r[rowKeyFieldName])
					.ToList();
		}

		protected override void OnAfterSetModel()
		{
			if (this.serverSideController != null)
			{
				View.ColumnFilterChanged += OnViewColumnFilterChanged;
				View.StartSorting += OnViewStartSorting;
				// The count is resynced, so the first Layout after the new model is not taken as a
				// sort change.
				this.sortedColumnsCount = View.SortedColumns.Count;
				View.Layout += this.OnViewLayout;
			}
			if (this.autoupdateController != null)
			{
				// Builds a snapshot of each row key and a hash of its values for the autoupdate
				// controller. Keys must be unique, because Dictionary.Add throws on a repeated
				// key.
				var data = new Dictionary<object, int?>();
				for (var i = 0; i < View.DataRowCount; i++)
				{
					var dataRow = View.GetDataRow(i);
					var key = dataRow[rowKeyFieldName];
					var hashCode = dataRow.ItemArray.GetItemsHashCode();
					data.Add(key,hashCode);
				}

				autoupdateController.StartAsync(data, this.AddOrUpdateDataRow, this.DeleteDataRow);
			}

			if (View.OptionsSelection.MultiSelect == false)
			{
				base.OnAfterSetModel();
				return;
			}

			if (rowKeyFieldName.IsEmpty())
			{
				return;
			}

			// Selection changes are batched. The finally block still ends the batch when the early
			// return below is taken.
			View.BeginSelection();

			try
			{
				View.ClearSelection();

				if (selectedKeyValues.IsEmpty())
				{
					return;
				}

				// Every saved key is compared against every data row. Keys no longer present in
				// the new model leave nothing selected.
				foreach (var val in selectedKeyValues)
				{
					for (var i = 0; i < View.DataRowCount; i++)
					{
						var handle = View.GetRowHandle(i);
						if (handle < 0)
						{
							continue;
						}
						var dataRow = View.GetDataRow(handle);
						if (dataRow == null)
						{
							continue;
						}

						if (val.Equals(dataRow[rowKeyFieldName]))
						{
							View.SelectRow(handle);
						}
					}
				}
			}
			finally
			{
				View.EndSelection();
			}
		}

		private async void OnViewColumnFilterChanged(object sender, EventArgs e)
		{
			// Detached while the refresh runs, so filter changes caused by reloading do not call
			// this handler again.
			View.ColumnFilterChanged -= OnViewColumnFilterChanged;
			try
			{
				await RefreshData();
			}
			finally
			{
				View.ColumnFilterChanged += OnViewColumnFilterChanged;
			}
		}

		private IEnumerable<GridColumnSortInfo> GetSortedColumns()
		{
			foreach (GridColumn column in View.SortedColumns)
			{
				// Columns with no sort order are skipped. Unbound object columns send
				// FieldNameSortGroup, and the order maps to ASC or DESC.
				if (column.SortOrder == ColumnSortOrder.None)
				{
					continue;
				}

				var fieldName = column.FieldName;
				if (column.UnboundType == UnboundColumnType.Object)
				{
					fieldName = column.FieldNameSortGroup;
				}
				yield return new GridColumnSortInfo
				{
					FieldName = fieldName,
					SortIndex = column.SortIndex,
					SortOrder = column.SortOrder == ColumnSortOrder.Ascending
						? GridColumnSortOrder.ASC
						: GridColumnSortOrder.DESC
				};
			}
		}

		private async Task RefreshData()
		{
			// A call made while another refresh or MoreRows is running is dropped, not queued. For
			// example, a filter change during a page load is not sent.
			if (isDataRefreshing)
			{
				return;
			}

			isDataRefreshing = true;
			try
			{
				await interactiveContext.ExecuteAsInteractiveAsync(async i =>
				{
					// The request carries the find text, every stored filter whether enabled or
					// not, and the current sort. Both sequences are lazy and are evaluated by the
					// controller.
					await serverSideController.RefreshData(i, new GridServerSideRefreshDataInfo
					{
						SearchingText = View.FindFilterText,
						GridColumnFilters = gridColumnFilters.Values.SelectMany(v => v),
						SortedColumns = this.GetSortedColumns(),
					});
				});
				// Status bar visibility is updated only after a successful refresh. The guard is
				// reset either way.
				menuActionsControl.StatusBar.Visible = gridColumnFilters.Any();
			}
			finally
			{
				isDataRefreshing = false;
			}
		}

		private async Task MoreRows()
		{
			if (isDataRefreshing)
			{
				return;
			}
			isDataRefreshing = true;
			try
			{
				await interactiveContext.ExecuteAsInteractiveAsync(async i =>
				{
					await serverSideController.MoreRows(i);
				});
			}
			finally
			{
				isDataRefreshing = false;
			}
		}

		private async void OnViewMouseUp(object sender, MouseEventArgs e)
		{
			// Only left clicks are handled.
			if (e.Button != MouseButtons.Left)
			{
				return;
			}

			var info = View.CalcHitInfo(e.Location);
			if (info == null)
			{
				return;
			}

			if (info.Column == null)
			{
				return;
			}

			var fieldName = info.Column.FieldName;
			if (info.Column.UnboundType == UnboundColumnType.Object)
			{
				fieldName = info.Column.FieldNameSortGroup;
			}
			switch (info.HitTest)
			{
				// A header click on a field the server cannot sort is marked handled so the grid
				// does not sort it locally. LayoutChanged then redraws the header.
				case GridHitTest.Column:
					if (!this.sortableFieldNames.Contains(fieldName))
					{
						var args = e as DXMouseEventArgs;
						args.Handled = true;
						this.View.LayoutChanged();
					}
					break;
				case GridHitTest.ColumnFilterButton:
					await this.ApplyGridColumnFilter(fieldName);
					break;
				default:
					return;
			}
		}

		private async Task ApplyGridColumnFilter(string fieldName)
		{
			BaseGridColumnFilterInfo info = null;
			// The filter description is fetched synchronously. A null result means the field
			// offers no filter.
			interactiveContext.ExecuteAsInteractive(i =>
			{
				info = serverSideController.GetGridColumnFilterInfo(i, fieldName);
			});
			
			if (info == null)
			{
				return;
			}

			// A new list is stored back only when a dialog adds to it, so cancelling leaves no
			// empty entry.
			if (!gridColumnFilters.TryGetValue(fieldName, out List<BaseGridColumnFilter> filters))
			{
				filters = new List<BaseGridColumnFilter>();
			}

			var result = false;
			// A filter kind without a matching case leaves result false, so nothing changes.
			switch (info)
			{
				case GridColumnDictionaryFilterInfo dictionaryFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, dictionaryFilterInfo, filters);
					break;
				case GridColumnBrowseFilterInfo controllerFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, controllerFilterInfo, filters);
					break;
				case GridColumnDateFilterInfo dateFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, dateFilterInfo, filters);
					break;
				case GridColumnNumberFilterInfo numberFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, numberFilterInfo, filters);
					break;
				case GridColumnAmountFilterInfo amountFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, amountFilterInfo, filters);
					break;
				case GridColumnFileTypeFilterInfo fileFilterInfo:
					result = this.ApplyGridColumnFilter(fieldName, fileFilterInfo, filters);
					break;
			}

			if (result == false)
			{
				return;
			}

			this.gridColumnFilters[fieldName] = filters;
			RefreshStatusFilterItems();
			await RefreshData();
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnDictionaryFilterInfo info,
			List<BaseGridColumnFilter> filters)
		{
			if (info.Items.IsEmpty())
			{
				return false;
			}

			// Keeps only items whose Id has no selection filter yet. For example, items {1,2,3}
			// with an existing filter on 2 give {1,3}.
			var availableItems = info.Items
				.SelectMany(item => filters.OfType<GridColumnSelectionItemFilter>()
					.Where(i => i.Value.Id == item.Id)
					.DefaultIfEmpty(), (item, filter) => new { item, filter })
				.Where(a => a.filter == null)
				.Select(a => a.item)
				.ToList();
			return this.IsFilterApplied<GridColumnSelectionItemFilter>(fieldName, availableItems, filters);
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnFileTypeFilterInfo info,
			List<BaseGridColumnFilter> filters)
		{
			if (info.Items.IsEmpty())
			{
				return false;
			}

			// The same exclusion as the dictionary case, but matched by Name, so file types
			// already filtered are not offered again.
			var availableItems = info.Items
				.SelectMany(item => filters.OfType<GridColumnSelectionFileTypeFilter>()
					.Where(i => i.Value.Name == item.Name)
					.DefaultIfEmpty(), (item, filter) => new { item, filter })
				.Where(a => a.filter == null)
				.Select(a => a.item)
				.ToList();
			return this.IsFilterApplied<GridColumnSelectionFileTypeFilter>(fieldName, availableItems, filters);
		}

		private bool IsFilterApplied<T>(string fieldName, List<SelectableItemInfo> items, List<BaseGridColumnFilter> filters) where T : IGridColumnSelectionFilter, new()
		{
			// No dialog is shown when every item is already filtered.
			if (items.Count == 0)
			{
				return false;
			}

			var result = false;
			var model = new SelectionItemsModel
			{
				Item = items,
				Layout = new ModalViewModelLayout
				{
					BackColor = this.host.BackColor,
					OkCaption = resourceManager.GetLocalizableText("OK"),
					CancelCaption = resourceManager.GetLocalizableText("Cancel"),
					Title = resourceManager.GetLocalizableText("SelectionItems")
				},
				Action = v =>
				{
					if (v.IsEmpty())
					{
						return;
					}
					// Runs when the dialog confirms. Each chosen value becomes one filter of type
					// T, and an empty choice leaves result false.
					filters.AddRange(v.Select(i => new T()
					{
						FieldName = fieldName, Value = i
					}).Cast<BaseGridColumnFilter>());
					result = true;
				}
			};
			var selectionItemsControl = new SelectionItemsControl(resourceManager);
			selectionItemsControl.Init(model);
			selectionItemsControl.FormBorderStyle = FormBorderStyle.None;
			selectionItemsControl.ShowInTaskbar = false;
			host.SetFormLocation(selectionItemsControl);
			// ShowModal blocks until the dialog closes, so result already reflects the Action when
			// it is returned.
			selectionItemsControl.ShowModal();
			return result;
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnBrowseFilterInfo info,
			List<BaseGridColumnFilter> filters)
		{
			ICollection<SelectableItemInfo> selectedItems = null;

			interactiveContext.ExecuteAsInteractive(i =>
			{
				// The controller performs the selection itself. Items already filtered are
				// dropped, and the rest are added without another dialog.
				selectedItems = serverSideController.SelectItems(i, info);
			});
			if (selectedItems.IsEmpty())
			{
				return false;
			}

			var availableItems = selectedItems
				.SelectMany(item => filters.OfType<GridColumnSelectionItemFilter>()
					.Where(i => i.Value.Id == item.Id)
					.DefaultIfEmpty(), (item, filter) => new { item, filter })
				.Where(a => a.filter == null)
				.Select(a => a.item)
				.ToList();
			if (availableItems.Count == 0)
			{
				return false;
			}

			filters.AddRange(availableItems.Select(i => new GridColumnSelectionItemFilter
			{
				FieldName = fieldName,
				Value = i
			}));

			return true;
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnDateFilterInfo info, List<BaseGridColumnFilter> filters)
		{
			var result = false;
			var model = new DatesPeriodModel
			{
				Layout = new DatesPeriodModelLayout
				{
					BackColor = host.BackColor,
					Title = resourceManager.GetLocalizableText("SelectDatesPeriod"),
					OkCaption = resourceManager.GetLocalizableText("Ok"),
					CancelCaption = resourceManager.GetLocalizableText("Cancel"),
					BeginCaption = resourceManager.GetLocalizableText("of"),
					EndCaption = resourceManager.GetLocalizableText("ToDate"),
					WithTime = info.WithTime,
					TodayCaption = resourceManager.GetLocalizableText("Today"),
					YesterdayCaption = resourceManager.GetLocalizableText("Yesterday"),
					TomorrowCaption = resourceManager.GetLocalizableText("Tomorrow"),
					FormCaption = info.FilterFormCaption,
					Options = info.Options
				},
				Item = new DatesPeriodModelItem(),
				Action = v =>
				{
					// A fixed period with neither bound set is treated as a cancel.
					if (v.Type == DatesPeriodModelItemType.Absolute && v.BeginDateTime == null && v.EndDateTime == null)
					{
						return;
					}

					GridColumnDateFilterValue filterValue;
					switch (v.Type)
					{
						// Fixed (absolute) periods keep their dates. Other choices, such as today, are
						// stored as a relative type.
						case DatesPeriodModelItemType.Absolute:
							filterValue = new GridColumnDateFilterAbsoluteValue
							{
								Begin = v.BeginDateTime,
								End = v.EndDateTime
							};
							break;
						default:
							filterValue = new GridColumnDateFilterRelativeValue
							{
								Value = v.Type
							};
							break;
					}
					filters.Add(new GridColumnDateFilter
					{
						Caption = info.FilterFormCaption,
						FieldName = fieldName,
						Value = filterValue
					});
					result = true;
				}
			};
			var datesPeriodView = new DatesPeriodView();
			datesPeriodView.Init(model);
			datesPeriodView.FormBorderStyle = FormBorderStyle.None;
			datesPeriodView.ShowInTaskbar = false;
			host.SetFormLocation(datesPeriodView);
			datesPeriodView.ShowModal();
			return result;
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnAmountFilterInfo info, List<BaseGridColumnFilter> filters)
		{
			var result = false;
			var amountItem = new AmountsPeriodModel
			{
				Layout = new AmountsPeriodModelLayout
				{
					BackColor = host.BackColor,
					Title = resourceManager.GetLocalizableText("SelectAmountsPeriod"),
					OkCaption = resourceManager.GetLocalizableText("Ok"),
					CancelCaption = resourceManager.GetLocalizableText("Cancel"),
					MinCaption = resourceManager.GetLocalizableText("Min"),
					MaxCaption = resourceManager.GetLocalizableText("Max")
				},
				Item = new AmountsPeriodModelItem(),
				Action = v =>
				{
					// Both bounds empty counts as a cancel. A single bound, such as Min 10 with no
					// Max, is accepted.
					if (v.Min == null && v.Max == null)
					{
						return;
					}
					filters.Add(new GridColumnAmountFilter
					{
						Caption = info.FilterFormCaption,
						FieldName = fieldName,
						Min = v.Min,
						Max = v.Max
					});
					result = true;
				}
			};
			var amountsPeriodView = new AmountsPeriodView();
			amountsPeriodView.Init(amountItem);
			amountsPeriodView.FormBorderStyle = FormBorderStyle.None;
			amountsPeriodView.ShowInTaskbar = false;
			host.SetFormLocation(amountsPeriodView);
			amountsPeriodView.ShowModal();
			return result;
		}

		private bool ApplyGridColumnFilter(string fieldName, GridColumnNumberFilterInfo info, List<BaseGridColumnFilter> filters)
		{
			var result = false;
			var numbersPeriodModel = new NumbersPeriodModel
			{
				Layout = new NumbersPeriodModelLayout
				{
					BackColor = host.BackColor,
					OkCaption = resourceManager.GetLocalizableText("Ok"),
					CancelCaption = resourceManager.GetLocalizableText("Cancel"),
					FromCaption = resourceManager.GetLocalizableText("Activity_From"),
					ToCaption = resourceManager.GetLocalizableText("Activity_To")
				},
				Item = new NumbersPeriodModelItem(),
				Action = v =>
				{
					// Both bounds empty counts as a cancel, while a one-sided range is accepted.
					if(v.From == null && v.To == null)
					{
						return;
					}

					filters.Add(new GridColumnNumberFilter
					{
						Caption = info.FilterFormCaption,
						FieldName = fieldName,
						From = v.From,
						To = v.To
					});
					result = true;
				}
			};
			var numbersPeriodView = new NumbersPeriodView();
			numbersPeriodView.Init(numbersPeriodModel);
			numbersPeriodView.FormBorderStyle = FormBorderStyle.None;
			numbersPeriodView.ShowInTaskbar = false;
			host.SetFormLocation(numbersPeriodView);
			numbersPeriodView.ShowModal();
			return result;
		}

		private void RefreshMenuItems()
		{
			var pages = new List<MenuActionsPageInfo>();
			if (actionsController != null)
			{
				// The controller supplies pages based on the selected row objects, and the fixed
				// page from AddMenuActions is appended last.
				var selected = View.GetSelectedRows().Select(i => View.GetRow(i)).ToList();
				pages.AddRange(actionsController.GetPages(selected));
			}

			if (page != null)
			{
				pages.Add(page);
			}

			menuActionsControl.RefreshActions(pages);
			RefreshStatusFilterItems();
			if (menuActionsCustomizationLayout == null)
			{
				return;
			}

			// Each layout item is copied, so the control never receives the stored layout objects
			// themselves.
			var copy = new MenuActionsCustomizationLayout();
			copy.AddRange(menuActionsCustomizationLayout.Select(i => new MenuActionsCustomizationLayoutItem
			{
				Key = i.Key,
				Visible = i.Visible,
				Text = i.Text
			}));
			menuActionsControl.ApplyCustomizationLayout(copy);
		}

		private void RefreshStatusFilterItems()
		{
			if (menuActionsControl.StatusBar == null)
			{
				return;
			}

			// Removing an item from the ribbon's Items also removes its links, so the loop ends
			// once the status bar is empty.
			while (menuActionsControl.StatusBar.ItemLinks.Count > 0)
			{
				var item = menuActionsControl.StatusBar.ItemLinks[0].Item;
				menuActionsControl.Items.Remove(item);
			}

			// Adds one button per stored filter. Filter types without a case get no button.
			var filters = this.gridColumnFilters.Values.SelectMany(i => i).ToList();
			if (filters.Count > 0)
			{
				foreach (var filter in filters)
				{
					switch (filter)
					{
						case GridColumnSelectionItemFilter dictionaryFilter:
							this.RefreshStatusFilterItem(dictionaryFilter);
							break;
						case GridColumnDateFilter dateFilter:
							this.RefreshStatusFilterItem(dateFilter);
							break;
						case GridColumnAmountFilter amountFilter:
							this.RefreshStatusFilterItem(amountFilter);
							break;
						case GridColumnNumberFilter numberFilter:
							this.RefreshStatusFilterItem(numberFilter);
							break;
						case GridColumnSelectionFileTypeFilter fileFilter:
							this.RefreshStatusFilterItem(fileFilter);
							break;
						default:
							break;
					}
				}
			}
		}

		private void RefreshStatusFilterItem(GridColumnSelectionItemFilter filter)
		{
			var name = filter.Value.Name;
			Image image = null;
			// The picture is optional. Without a key the button shows only its caption.
			if (!filter.Value.PictureKey.IsEmpty())
			{
				image = resourceManager.GetPicture(filter.Value.PictureKey, new Size(16, 16));
			}

			var filterBarItem = GetFilterBarItem(filter, name, image);
			menuActionsControl.StatusBar.ItemLinks.Add(filterBarItem);
		}

		private void RefreshStatusFilterItem(GridColumnSelectionFileTypeFilter filter)
		{
			var name = filter.Value.Name;
			Image image = null;
			if (!filter.Value.PictureKey.IsEmpty())
			{
				image = resourceManager.GetPicture(filter.Value.PictureKey, new Size(16, 16));
			}

			var filterBarItem = GetFilterBarItem(filter, name, image);
			menuActionsControl.StatusBar.ItemLinks.Add(filterBarItem);
		}

		private void RefreshStatusFilterItem(GridColumnDateFilter filter)
		{
			var values = new List<string>();
			Image image = null;
			switch (filter.Value)
			{
				case GridColumnDateFilterAbsoluteValue absoluteValue:
					image = resourceManager.GetPicture("ClbCalendar", new Size(16, 16));
					// An absolute value shows the caption followed by whichever of the two bounds
					// are set, each with its localized prefix.
					values.Add(filter.Caption + ": ");
					if (absoluteValue.Begin != null)
					{
						values.Add(resourceManager.GetLocalizableText("of") + " " + absoluteValue.Begin.Value.ToShortDateString());
					}

					if (absoluteValue.End != null)
					{
						values.Add(resourceManager.GetLocalizableText("ToDate") + " " + absoluteValue.End.Value.ToShortDateString());
					}
					break;
				case GridColumnDateFilterRelativeValue relativeValue:
					image = resourceManager.GetPicture("ClbCalendarDayOne", new Size(16, 16));
					string relativeValues = null;
					// Only today, yesterday and tomorrow have captions. Any other relative type
					// stored by the date dialog throws here.
					switch (relativeValue.Value)
					{
						case DatesPeriodModelItemType.Today:
							relativeValues = resourceManager.GetLocalizableText("Today");
							break;
						case DatesPeriodModelItemType.Yesterday:
							relativeValues = resourceManager.GetLocalizableText("Yesterday");
							break;
						case DatesPeriodModelItemType.Tomorrow:
							relativeValues = resourceManager.GetLocalizableText("Tomorrow");
							break;
						default:
							throw new ArgumentOutOfRangeException("Value");
					}
					values.Add(filter.Caption + ": " + relativeValues);
					break;
				default:
					throw new ArgumentOutOfRangeException("Value");
			}

			var name = string.Join(" ", values) ?? "";
			var filterBarItem = GetFilterBarItem(filter, name, image);
			menuActionsControl.StatusBar.ItemLinks.Add(filterBarItem);
		}

		private void RefreshStatusFilterItem(GridColumnAmountFilter filter)
		{
			var values = new List<string>();
			if (filter.Min != null)
			{
				values.Add($"{resourceManager.GetLocalizableText("Min")}: [{filter.Min.Value}]");
			}

			if (filter.Max != null)
			{
				values.Add($"{resourceManager.GetLocalizableText("Max")}: [{filter.Max.Value}]");
			}

			// For example, Min 10 with no Max gives the caption, then "(Min: [10])" using the
			// localized Min text.
			var name = filter.Caption + ": (" + string.Join(", ", values) + ")";
			var image = resourceManager.GetPicture("Filter", new Size(16, 16));
			var filterBarItem = GetFilterBarItem(filter, name, image);
			menuActionsControl.StatusBar.ItemLinks.Add(filterBarItem);
		}

		private void RefreshStatusFilterItem(GridColumnNumberFilter filter)
		{
			var values = new List<string>();
			if (filter.From != null)
			{
				values.Add($"{resourceManager.GetLocalizableText("Activity_From")}: [{filter.From.Value}]");
			}

			if (filter.To != null)
			{
				values.Add($"{resourceManager.GetLocalizableText("Activity_To")}: [{filter.To.Value}]");
			}

			var name = filter.Caption + ": (" + string.Join(", ", values) + ")";
			var image = resourceManager.GetPicture("Filter", new Size(16, 16));
			var filterBarItem = GetFilterBarItem(filter, name, image);
			menuActionsControl.StatusBar.ItemLinks.Add(filterBarItem);
		}

		private BarItem GetFilterBarItem(BaseGridColumnFilter filter, string caption, Image image)
		{
			// Down mirrors Enabled. Toggling the button flips the filter's Enabled flag, rebuilds
			// the buttons and refreshes the data.
			var result = new BarButtonItem
			{
				Caption = caption,
				ButtonStyle = BarButtonStyle.CheckDropDown,
				DropDownEnabled = true,
				Down = filter.Enabled,
				ActAsDropDown = false
			};
			result.ImageOptions.Image = image;
			result.ItemAppearance.Normal.ForeColor = this.skin.ControlSkin.GridHeaderFontFillColor;
			result.ItemAppearance.Hovered.ForeColor = this.skin.ControlSkin.GridHeaderFontFillColor;
			result.DownChanged += async (s, e) =>
			{
				filter.Enabled = result.Down;
				this.RefreshStatusFilterItems();
				await this.RefreshData();
			};
			var dropDownControl = new DevExpress.XtraBars.PopupControlContainer();
			dropDownControl.BeforePopup += async (s, e) =>
			{
				// The popup never opens. Clicking the drop-down part removes this filter instead,
				// which matches the cross icon drawn there.
				e.Cancel = true;
				var task = Task.Run(() => this.host.SafeInvoke(async c =>
				{
					this.gridColumnFilters[filter.FieldName].Remove(filter);
					if (this.gridColumnFilters[filter.FieldName].Count == 0)
					{
						// A field whose list becomes empty is removed, so gridColumnFilters.Any()
						// keeps the status bar hidden when no filters remain.
						this.gridColumnFilters.Remove(filter.FieldName);
					}

					this.RefreshStatusFilterItems();
					await this.RefreshData();
				}, true));
				await task;
			};
			result.DropDownControl = dropDownControl;
			// Buttons are recreated on every status bar rebuild, so each drop-down container is
			// disposed together with its item.
			result.Disposed += (s, e) => { dropDownControl?.Dispose(); };
			return result;
		}

		private void SaveLayout(MenuActionsCustomizationLayout layout)
		{
			actionsController.SaveLayout(layout);
			// The layout is reloaded after saving, so the stored copy matches what the controller
			// persisted before menus are reapplied.
			menuActionsCustomizationLayout = actionsController.LoadLayout();
			RefreshMenuItems();
		}

		#region Event handlers

		private void OnHostDisposed(object sender, EventArgs e)
		{
			host.Disposed -= this.OnHostDisposed;
			// StopAsync is not awaited. Disposal continues while autoupdate shuts down.
			this.autoupdateController?.StopAsync();
			this.barAndDockingController?.Dispose();
		}

		private void AddOrUpdateDataRow(DataRow dataRow)
		{
			// Autoupdate callbacks run through SafeInvoke on the host. Nothing happens when host
			// is null.
			host?.SafeInvoke(c =>
			{
				interactiveContext.ExecuteAsInteractive(interactive =>
				{
					View.BeginDataUpdate();
					try
					{
						// Only DataTable data sources are updated. Any other source is ignored.
						var view = View.GridControl.DataSource as DataTable;
						if (view == null)
						{
							return;
						}
						var key = dataRow[rowKeyFieldName];
						DataRow row = null;
						// A linear scan finds the first row with the same key. If none exists, a
						// new row is appended.
						foreach (DataRow existingRow in view.Select())
						{
							if (existingRow[rowKeyFieldName].Equals(key))
							{
								row = existingRow;
								break;
							}
						}

						if (row == null)
						{
							row = view.NewRow();
							view.Rows.Add(row);
						}

						// The whole value array is copied, so the incoming row must have the same
						// column order as the table.
						row.ItemArray = dataRow.ItemArray;
						// Accepting changes keeps the updated row from appearing as added or
						// modified.
						row.AcceptChanges();
						view.AcceptChanges();
					}
					finally
					{
						View.EndDataUpdate();
						// This is the grid's own data refresh, which reapplies the local view. It
						// is not this class's server RefreshData.
						View.RefreshData();
					}
				});
			}, true);
		}

		private void DeleteDataRow(object dataRowKey)
		{
			host?.SafeInvoke(c =>
			{
				interactiveContext.ExecuteAsInteractive(interactive =>
				{
					View.BeginDataUpdate();
					try
					{
						var view = View.GridControl.DataSource as DataTable;
						if (view == null)
						{
							return;
						}

						foreach (DataRow row in view.Select())
						{
							// The key column is read as Int32 and widened to long before Equals. A
							// boxed long 42 matches, but an int 42 does not, and a non-Int32
							// column throws. Only the first match is removed.
							if (((long)(Int32)row[rowKeyFieldName]).Equals(dataRowKey))
							{
								view.Rows.Remove(row);
                                view.AcceptChanges();
								break;
							}
						}
					}
					finally
					{
						View.EndDataUpdate();
					}
				});
			}, true);
		}

		#endregion
	}
}
