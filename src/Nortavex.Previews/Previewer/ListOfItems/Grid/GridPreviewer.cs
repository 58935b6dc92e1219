/*
 * Drives a grid preview of item rows. It builds the ribbon-style menu action pages for the current
 * selection, runs the chosen actions on each selected item, and refreshes the grid afterwards. For
 * views with custom SQL it rebuilds the query on each refresh, adding the search text, enabled
 * column filters, sorted columns and a growing row limit. The fields userFilter,
 * gridColumnFilters, sortedColumns and topItemCount are set by RefreshData, MoreRows and Refresh
 * and read later by GetCustomSQL. GetPages also stores the selected item ids that InvokeMenuAction
 * later works on, so pages must be built before one of their buttons is clicked.
 */
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.SharedActions;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.TimeZoneConversion;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Controls.MenuActions;
using Nortavex.HtmlRazorEngine;
using Nortavex.Previews.Models;
using Nortavex.Utils;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using BusinessItem = OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using Nortavex.ObjectModel;
using Nortavex.Controls.SelectionItem;

#pragma warning disable 4014

namespace Nortavex.Previews.Previewer.ListOfItems.Grid
{
    /// <summary>
    /// Acts as the grid's server-side controller and menu-actions controller. InitView registers
    /// this instance with the view for menu actions and server-side filtering, and the view then
    /// calls back into it.
    /// </summary>
    internal class GridPreviewer : RowsPreviewerBase<ViewGridInfo, IGridView>, IGridPreviewer, IGridServerSideController, IListViewMenuActionsController
    {
        #region Private Constants

        /// <summary>
        /// The top size increment
        /// </summary>
        private const int TopItemCountSize = 50;

        /// <summary>
        /// These captions are the names shown in the file-type filter and also the keys
        /// GetFileExtensions matches on, so changing one changes both the text shown and the match.
        /// </summary>
        private const string MsWordCaption = "MS Word";
        private const string MsExcelCaption = "MS Excel";
        private const string MsPowerPointCaption = "MS PowerPoint";
        private const string ImagesCaption = "Images";
        private const string PdfCaption = "PDF";
        private const string TextFileCaption = "Text file";

        #endregion
        #region Private Members

        /// <summary>
        /// The mapper of <see cref="MenuActionsPageInfo"/>
        /// </summary>
        private readonly IMenuItemsMapper menuItemsMapper;

        /// <summary>
        /// The autoupdate controller
        /// </summary>
        private readonly IItemAutoupdateController autoupdateController;
        /// <summary>
        /// Turns item ids into display text and picture keys for the selectable lists of dictionary
        /// and browse filters.
        /// </summary>
        private readonly IBusinessItemTextService businessItemTextService;

        /// <summary>
        /// Selected item unique identifiers
        /// </summary>
        private readonly ICollection<ItemUniqueId> selectedItemUniqueIds = new List<ItemUniqueId>();

        /// <summary>
        /// Id выбранного айтема
        /// </summary>
        private long selectedItemId;

        /// <summary>
        /// The top item count
        /// </summary>
        private volatile int topItemCount;

        /// <summary>
        /// The user filter
        /// </summary>
        private string userFilter;

        /// <summary>
        /// The grid column filters
        /// </summary>
        private ICollection<BaseGridColumnFilter> gridColumnFilters;

        /// <summary>
        /// The filters
        /// </summary>
        private IDictionary<string, ViewGridColumnFilterInfo> filters;

        /// <summary>
        /// The sorted columns
        /// </summary>
        private ICollection<GridColumnSortInfo> sortedColumns;

        /// <summary>
        /// The menu item
        /// </summary>
        private MenuItem myMenuItem;

        #endregion
        #region Constructors

        /// <summary>
        /// Initializes new instance of the <see cref="GridPreviewer"/>
        /// </summary>
        /// <param name="view">Instance of <see cref="IGridView"/></param>
        /// <param name="menuItemsMapper">The mapper of <see cref="MenuActionsPageInfo"/></param>
        /// <param name="autoupdateController">The autoupdate controller</param>
        /// <param name="businessItemTextService">The business item text service</param>
        public GridPreviewer(
            IGridView view,
            IMenuItemsMapper menuItemsMapper,
            IItemAutoupdateController autoupdateController,
            IBusinessItemTextService businessItemTextService)
            : base(view)
        {
            this.menuItemsMapper = menuItemsMapper;
            this.autoupdateController = autoupdateController;
            this.businessItemTextService = businessItemTextService;
            topItemCount = TopItemCountSize;
        }

        #endregion
        #region Private properties

        /// <summary>
        /// Gets the menu item
        /// </summary>
        private MenuItem MenuItem
        {
            get
            {
                // Lazily resolves the menu item under a key made from the type and preview names,
                // for example "GridPreviewer_" followed by the preview name. An existing entry is
                // reused and a missing one is added, and InheritKey is set in both cases before
                // the item is cached.
                if (myMenuItem == null)
                {
                    var menuItemKey = GetType().Name + "_" + Preview.Name;

                    MenuItem newMenuItem;
                    if (DataProvider.Menus.KeyExists(menuItemKey))
                    {
                        newMenuItem = DataProvider.Menus[menuItemKey];
                    }
                    else
                    {
                        newMenuItem = DataProvider.Menus.Add(menuItemKey);
                    }

                    newMenuItem.InheritKey = true;

                    myMenuItem = newMenuItem;
                }

                return myMenuItem;
            }
        }

        #endregion
        #region IGridPreviewer Members

        /// <summary>
        /// Gets <see cref="IGridView"/> instance
        /// </summary>
        /// <returns>The <see cref="IGridView"/> instance</returns>
        public IGridView GetGridView()
        {
            return View;
        }

        /// <summary>
        /// Gets top item count
        /// </summary>
        public int TopItemCount
        {
            get
            {
                return topItemCount;
            }
            private set
            {
                topItemCount = value;
            }
        }

        /// <summary>
        /// Gets the pages based on selected items in grid
        /// </summary>
        /// <param name="selectedItems">The selected items in grid</param>
        /// <returns>The collection of <see cref="MenuActionsPageInfo"/></returns>
        public IEnumerable<MenuActionsPageInfo> GetPages(IEnumerable<object> selectedItems)
        {
            // Pages are keyed by URI, so later merging can find the home page and add to it
            // instead of duplicating it.
            var pages = new Dictionary<string, MenuActionsPageInfo>();

            // Ids from the previous selection must not carry over to buttons built now.
            selectedItemUniqueIds.Clear();

            // Without menu actions configured the result is an empty collection, not even the home
            // page.
            if (ViewType.MenuActions == null)
            {
                return pages.Values;
            }

            var home = new MenuActionsPageInfo
            {
                URI = "main",
                Text = DataProvider.Portal.Translation.GetTranslationText("Home"),
                Groups = new Dictionary<string, MenuActionsGroupInfo>()
            };

            pages.Add(home.URI, home);

            // The New group is offered only when an item type is configured. The type GUID may
            // name a group of business objects, in which case all its members are offered, or a
            // single business object.
            if (!StringExtensions.IsEmpty(ViewType.MenuActions.ItemTypeGuid))
            {
                var objectInfos = DataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ViewType.MenuActions.ItemTypeGuid)
                    ? DataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos[ViewType.MenuActions.ItemTypeGuid].Members()
                    : new[] { DataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[ViewType.MenuActions.ItemTypeGuid] };
                // Keeps only the object types the current user may create. If none remain, the New
                // group is left out entirely.
                objectInfos = objectInfos
                   .Where(i => DataProvider.Portal.User.HasPermission(i.SecurityGroupGUID, ItemPermission.Create))
                   .ToArray();

                if (objectInfos.Any())
                {
                    var startGroup = new MenuActionsGroupInfo
                    {
                        URI = home.URI + @"\New",
                        Text = DataProvider.Portal.Translation.GetTranslationText("New"),
                        AllowMinimize = true,
                        AllowReduce = true,
                        Links = new Dictionary<string, IMenuActionsItemLink>()
                    };

                    // The first CreateItemActionInfo of the view, if any, replaces the default
                    // creation behaviour of every New button.
                    AddHomeNewActions(startGroup, objectInfos, ViewType.Actions.OfType<CreateItemActionInfo>().FirstOrDefault());

                    home.Groups.Add("New", startGroup);
                }
            }

            // With nothing selected only the home page, possibly holding the New group, is
            // returned.
            if (selectedItems.IsEmpty())
            {
                return pages.Values;
            }

            if (StringExtensions.IsEmpty(ViewType.MenuActions.ItemBoidFieldName) || StringExtensions.IsEmpty(ViewType.MenuActions.ItemIdFieldName))
            {
                return pages.Values;
            }

            // Null entries are skipped. Cast throws InvalidCastException if a selected item is not
            // a DataRowView.
            var rows = selectedItems.Cast<DataRowView>().Where(i => i != null);

            var selectedItemIds = rows
                .Select(i => new ItemUniqueId(Convert.ToInt64(i[ViewType.MenuActions.ItemIdFieldName]), Convert.ToInt64(i[ViewType.MenuActions.ItemBoidFieldName])))
                .ToList();

            // Delete is shown only if the user holds static Delete permission on every distinct
            // business object type among the selected rows. For example, two rows of type A and
            // one of type B need Delete on both A and B.
            if (selectedItemIds.Select(i => i.Boid).Distinct().Select(i => DataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[i]).All(i => DataProvider.Portal.User.HasPermissionStatic(i.SecurityGroupGUID, ItemPermission.Delete)))
            {
                var menuDelete = new MenuActionsGroupInfo
                {
                    URI = home.URI + @"\Delete",
                    Text = DataProvider.Portal.Translation.GetTranslationText("Delete"),
                    AllowMinimize = true,
                    AllowReduce = true,
                    Links = new Dictionary<string, IMenuActionsItemLink>()
                };

                AddHomeDeleteAction(menuDelete, selectedItemIds, ViewType.Actions.OfType<DeleteItemActionInfo>().FirstOrDefault());

                home.Groups.Add("Delete", menuDelete);
            }

            // For each row, the values are rendered as SQL literal strings and a MenuItemManager
            // is built for that row's business object and id. The mapper then turns it into that
            // row's own menu pages. The row's id is recorded for InvokeMenuAction at the same
            // time.
            var localPages = new List<MenuActionsPageInfo>();
            foreach (var row in rows)
            {
                var values = BuildPropertiesDictionary(row);
                var selectedItem = new ItemUniqueId(Convert.ToInt64(values[ViewType.MenuActions.ItemIdFieldName]), Convert.ToInt64(values[ViewType.MenuActions.ItemBoidFieldName]));
                var boInfo = DataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[selectedItem.Boid];
                menuItemsMapper.Init(DataProvider.Portal);
                var menuItems = new MenuItemManager(boInfo, DataProvider, selectedItem.Id, values, MenuItem);

                localPages.AddRange(menuItemsMapper.GetMenuActionsPages(menuItems));

                selectedItemUniqueIds.Add(selectedItem);
            }

            if (localPages.IsEmpty())
            {
                return pages.Values;
            }

            // Keeps only the actions that every selected row offers. Leaf URIs are counted across
            // all rows' pages, and a URI survives only if its count equals the number of selected
            // rows. With three rows selected, an action present in all three is kept, and one
            // present in two is dropped.
            var leafUris = GetLeafUris(localPages)
                .ToList()
                .GroupBy(i => i)
                .Select(i => new { URI = i.Key, Count = i.Count() })
                .Where(i => i.Count == selectedItemIds.Count)
                .Select(i => i.URI).ToList();

            // The result starts from the home page, which already holds New and Delete. The
            // per-row pages are merged into it, filtered to the common leaf URIs.
            var targetItems = pages.ToDictionary(i => i.Key, i => (MenuActionsBaseItemInfo)i.Value);

            AddMenuActionItems(targetItems, localPages, leafUris);

            return targetItems.Values.Cast<MenuActionsPageInfo>();
        }

        #endregion
        #region Private methods

        /// <summary>
        /// Построить словарь {Свойство=Данные}
        /// </summary>
        /// <param name="row">Текущая строка грида</param>
        /// <returns>Словарь</returns>
        private IDictionary BuildPropertiesDictionary(DataRowView row)
        {
            // Keys are compared case-insensitively, so field names from the view configuration
            // need not match the column names' case.
            var properties = new Dictionary<string, object>(row.Row.ItemArray.Length, StringComparer.InvariantCultureIgnoreCase);

            for (var j = 0; j < row.Row.ItemArray.Length; j++)
            {
                var column = row.Row.Table.Columns[j];
                var name = column.ColumnName;

                // Binary columns up to 80 bytes are rendered as text by GetValueSQL. Longer ones
                // are stored as the literal "0x01", and null ones as "NULL".
                if (column.DataType == typeof(byte[]))
                {
                    var value = row[j] as byte[];
                    if (value == null)
                    {
                        properties.Add(name, "NULL");
                    }
                    else if (value.Length <= 80)
                    {
                        properties.Add(name, GetValueSQL(row, j));
                    }
                    else
                    {
                        properties.Add(name, "0x01");
                    }
                }
                else
                {
                    properties.Add(name, GetValueSQL(row, j));
                }
            }

            return properties;
        }

        /// <summary>
        /// Получить значение для insert/update sql выражения в виде строки
        /// </summary>
        /// <param name="row">Текущая строка грида</param>
        /// <param name="columnIndex">Индекс текущей колонки</param>
        /// <returns>Строку со значением для insert/update sql выражения</returns>
        private string GetValueSQL(DataRowView row, int columnIndex)
        {
            // Renders a cell as a SQL literal. Each column type is handled separately, and a
            // failure returns a fallback string instead of throwing.
            var dataType = row.Row.Table.Columns[columnIndex].DataType;
            var value = row[columnIndex];

            if (dataType == typeof(DateTime))
            {
                if (!(value is DateTime))
                {
                    return "NULL";
                }

                var date = (DateTime)value;
                // A default DateTime (zero ticks) is treated like a missing value.
                if (date.Ticks == 0)
                {
                    return "NULL";
                }

                var propertyName = row.Row.Table.Columns[columnIndex].ColumnName;

                // The conversion rule for the column decides whether the value is shifted to
                // server time. Always always shifts it.
                var conversion = Portal.CurrentInstance.TimeZoneConversion.IsRequiredForProperty(propertyName);
                if (conversion == PropertyConversion.Always)
                {
                    return "{ ts '" + Portal.CurrentInstance.TimeZoneConversion.ToServerTime(propertyName, date).ToString("yyyy-MM-dd HH:mm:ss") + "' } ";
                }

                // ContextDependent shifts the value only when the property's context validator requires
                // it for this row.
                if (conversion == PropertyConversion.ContextDependent &&
                    Portal.CurrentInstance.TimeZoneConversion.GetContextValidator(propertyName).IsRequired(new TableAccessor(row), 0))
                {
                    return "{ ts '" + Portal.CurrentInstance.TimeZoneConversion.ToServerTime(propertyName, date).ToString("yyyy-MM-dd HH:mm:ss") + "' } ";
                }

                // When no time zone conversion applies, the stored value is formatted as it is, in
                // ODBC timestamp form "{ ts 'yyyy-MM-dd HH:mm:ss' } ".
                return "{ ts '" + date.ToString("yyyy-MM-dd HH:mm:ss") + "' } ";
            }

            if (dataType == typeof(string))
            {
                try
                {
                    // Single quotes are doubled, so O'Brien becomes 'O''Brien'.
                    return "'" + Convert.ToString(value).Replace("'", "''") + "'";
                }
                catch
                {
                    return "''";
                }
            }

            if (dataType == typeof(byte[]))
            {
                try
                {
                    var byteValue = (byte[])value;

                    if (byteValue == null)
                    {
                        return "NULL";
                    }

                    // Values over 8000 bytes are thrown and then caught just below, so they are
                    // returned as "0x" like any other conversion failure.
                    if (byteValue.Length > 8000)
                    {
                        throw new ArgumentException("Binary field overflow");
                    }

                    return TextConverter.ByteArrayToText(byteValue);
                }
                catch
                {
                    return "0x";
                }
            }

            if (dataType == typeof(bool))
            {
                if (Convert.ToBoolean(value))
                {
                    return "1";
                }

                return "0";
            }

            try
            {
                if (value == null)
                {
                    return "NULL";
                }

                // Numbers and other formattable values use invariant formatting, so 3.5 is written
                // as 3.5 whatever the current culture.
                if (value is IFormattable f)
                {
                    return f.ToString(null, NumberFormatInfo.InvariantInfo); // This is a number
                }

                return "'" + value.ToString().Replace("'", "''") + "'";  // This is text
            }
            catch
            {
                return string.Empty;
            }
        }

        #endregion
        #region IListViewMenuActionsController Members

        /// <summary>
        /// Загрузить раскладку пользователя
        /// </summary>
        /// <returns>Экземпляр <see cref="MenuActionsCustomizationLayout"/></returns>
        public MenuActionsCustomizationLayout LoadLayout()
        {
            // The layout is stored in user settings under a key tied to this preview's name. A
            // missing key gives null, meaning no saved layout.
            var settings = DataProvider.UserSettings;
            var key = GetMenuActionsLayoutKey();

            if (!settings.KeyExists(key))
            {
                return null;
            }

            string xml;

            try
            {
                // If reading the stored value fails, an empty string is passed on to the
                // deserializer.
                xml = settings.GetString(key);
            }
            catch
            {
                xml = string.Empty;
            }

            return XmlSerializationExtensions.Deserialize<MenuActionsCustomizationLayout>(xml);
        }

        /// <summary>
        /// Сохранить раскладку пользователя
        /// </summary>
        /// <param name="layout">Экзмепляр <see cref="MenuActionsCustomizationLayout"/></param>
        public void SaveLayout(MenuActionsCustomizationLayout layout)
        {
            var settings = DataProvider.UserSettings;
            var key = GetMenuActionsLayoutKey();

            // Write persists the settings after the value is set, so the layout survives beyond
            // this session.
            settings.SetValue(key, XmlSerializationExtensions.Serialize(layout, false));
            settings.Write();
        }

        #endregion
        #region IGridServerSideController Members

        /// <summary>
        /// Обновить данные
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/></param>
        /// <param name="info"><see cref="GridServerSideRefreshDataInfo"/></param>
        /// <returns><see cref="Task"/></returns>
        public async Task RefreshData(IInteractive interactive, GridServerSideRefreshDataInfo info)
        {
            // A new search or filter starts again from the first block of rows. A null
            // SortedColumns leaves sortedColumns null, which turns server-side sorting off in
            // GetCustomSQL.
            TopItemCount = TopItemCountSize;
            userFilter = info.SearchingText;
            // Disabled filters are dropped here, so GetCustomSQL sees only the ones that should
            // narrow the query.
            gridColumnFilters = info.GridColumnFilters.Where(i => i.Enabled).ToList();
            sortedColumns = info.SortedColumns?.ToList();

            // The control is disabled while data loads and enabled again in finally, even if the
            // refresh fails.
            View.Control.Enabled = false;
            try
            {
                await Refresh(false);
            }
            finally
            {
                View.Control.Enabled = true;
            }
        }

        /// <summary>
        /// Обработать запрос на добавление к выборке еще записей
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/></param>
        public async Task MoreRows(IInteractive interactive)
        {
            // Grows the row limit by one step, from 50 to 100 to 150, and reloads with the larger
            // limit.
            TopItemCount += TopItemCountSize;

            View.Control.Enabled = false;
            try
            {
                await Refresh(false);
            }
            finally
            {
                View.Control.Enabled = true;
            }
        }

        /// <summary>
        /// Обновить грид
        /// </summary>
        /// <param name="isUpdated">Флаг, показывающий, что данные обновились в бд</param>
        public override async Task Refresh(bool isUpdated)
        {
            // A change of the selected item resets the row limit, so a new context starts with the
            // first 50 rows even after MoreRows had raised it.
            var newSelectedItemId = DataProvider.SelectedItem.Id;
            if (Thread.VolatileRead(ref selectedItemId) != newSelectedItemId)
            {
                TopItemCount = TopItemCountSize;
                Thread.VolatileWrite(ref selectedItemId, newSelectedItemId);
            }

            await base.Refresh(isUpdated);
        }

        /// <summary>
        /// Получить имена колонок для серверной фильтрации
        /// </summary>
        public ICollection<string> GetFilterableFieldNames()
        {
            // Returns null when server-side filtering was not set up in InitView.
            return filters?.Select(i => i.Key).ToList();
        }

        /// <summary>
        /// Получить имена колонок для серверной сортировки
        /// </summary>
        public ICollection<string> GetSortableFieldNames()
        {
            return ViewType.SortableFieldNames ?? new List<string>();
        }

        /// <summary>
        /// Получить информацию для фильтра колонки
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/></param>
        /// <param name="fieldName">Имя колонки</param>
        /// <returns>Экземпляр <see cref="BaseGridColumnFilterInfo"/></returns>
        public BaseGridColumnFilterInfo GetGridColumnFilterInfo(IInteractive interactive, string fieldName)
        {
            // Returns null when no filters are configured or the field has none. Otherwise it maps
            // the view's filter definition to the matching grid filter info. Dictionary filters
            // load their items here, and file-type filters get the fixed caption list.
            if (filters.IsEmpty())
            {
                return null;
            }

            if (!filters.TryGetValue(fieldName, out var viewFilter))
            {
                return null;
            }

            if (viewFilter is ViewGridColumnDictionaryFilterInfo dictionaryFilter)
            {
                return new GridColumnDictionaryFilterInfo
                {
                    Items = GetSelectableItems(interactive, dictionaryFilter.BusinessObjectGuid)
                };
            }

            if (viewFilter is ViewGridColumnBrowseFilterInfo browseFilter)
            {
                return new GridColumnBrowseFilterInfo
                {
                    BusinessObjectGuid = browseFilter.BusinessObjectGuid,
                    RestrictionSQL = browseFilter.RestrictionSQL
                };
            }

            if (viewFilter is ViewGridColumnDateFilterInfo dateFilter)
            {
                return new GridColumnDateFilterInfo
                {
                    WithTime = dateFilter.WithTime,
                    FilterFormCaption = dateFilter.FilterFormCaption,
                    Options = dateFilter.Options
                };
            }

            if (viewFilter is ViewGridColumnNumberFilterInfo numberFilter)
            {
                return new GridColumnNumberFilterInfo
                {
                    FilterFormCaption = numberFilter.FilterFormCaption
                };
            }

            if (viewFilter is ViewGridColumnAmountFilterInfo amountFilter)
            {
                return new GridColumnAmountFilterInfo
                {
                    FilterFormCaption = amountFilter.FilterFormCaption
                };
            }

            if (viewFilter is ViewGridColumnFileTypeFilterInfo)
            {
                return new GridColumnFileTypeFilterInfo
                {
                    Items = GetSelectableFileTypes()
                };
            }

            return null;
        }

        /// <summary>
        /// Выбрать айтемы
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/></param>
        /// <param name="info">Экземпляр <see cref="GridColumnBrowseFilterInfo"/></param>
        public ICollection<SelectableItemInfo> SelectItems(IInteractive interactive, GridColumnBrowseFilterInfo info)
        {
            // Opens the selection dialog with nothing preselected, then turns the chosen ids into
            // Id/Name pairs using the medium display text.
            var oldIds = Array.Empty<long>();
            var newIds = interactive.SelectItems(info.BusinessObjectGuid, oldIds, info.RestrictionSQL);

            return businessItemTextService.GetItemsText(newIds, ItemCacheFormat.Medium)
               .Select(i => new SelectableItemInfo
               {
                   Id = i.Key,
                   Name = i.Value
               })
               .ToList();
        }

        #endregion
        #region BaseClass

        /// <summary>
        /// Gets sql for preview
        /// </summary>
        /// <returns>The sql</returns>
        protected override string GetSql()
        {
            // Only views with CustomSQLInfo get search, column filters, sorting and the row limit
            // built in. Other views use the base query unchanged.
            if (!(ViewType.SQL is CustomSQLInfo sql))
            {
                return base.GetSql();
            }

            return DataProvider.GetSQL(GetCustomSQL(sql));
        }

        /// <summary>
        /// Initializes <see cref="IPreview{TInfo}.Control"/>
        /// </summary>
        protected override void InitView()
        {
            // The order matters. Controls must exist before grouping, multi-selection and menu
            // actions are set on them, and the row key must be set before autoupdate is wired.
            base.InitView();

            View.InitControls();

            InitGrouping();

            InitMultiSelection();

            InitMenuActions();

            View.SetRowKeyFieldName(ViewType.RowKeyFieldName);

            // Autoupdate needs a row key, because it reloads single rows through GetDataRow by
            // that key.
            if (!StringExtensions.IsEmpty(ViewType.RowKeyFieldName))
            {
                autoupdateController.Init(GetDataRow, ViewType.MenuActions?.ItemTypeGuid);
                View.InitAutoupdate(autoupdateController);
            }

            if (!ViewType.Filters.IsEmpty() && ViewType.SQL is CustomSQLInfo)
            {
                // Server-side filtering is enabled only when filters are configured and the view
                // uses custom SQL, since only GetCustomSQL applies the filters. ToDictionary
                // throws if two filters share a FieldName.
                filters = ViewType.Filters.ToDictionary(k => k.FieldName);
                View.InitServerSideFilter(this);
            }
        }

        /// <summary>
        /// Получить кастомный CustomSQLInfo
        /// </summary>
        /// <param name="source">исходный CustomSQLInfo</param>
        /// <returns>новый CustomSQLInfo</returns>
        private CustomSQLInfo GetCustomSQL(CustomSQLInfo source)
        {
            // Full text
            var fullTextSearch = ContainerFactory.GetItem<IFullTextSearch>();
            // Every clause, starting with the source's own WHERE section, is later joined with "
            // AND ".
            var wheres = new List<string> { source.WhereSQLSection };
            if (!StringExtensions.IsEmpty(userFilter))
            {
                // This dereferences ViewType.MenuActions, so custom SQL with a search requires
                // MenuActions to be configured. The group ID is used when the type GUID names
                // a group; otherwise the single object's ID is used.
                var groupGuid = DataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ViewType.MenuActions.ItemTypeGuid)
                    ? DataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos[ViewType.MenuActions.ItemTypeGuid].ID
                    : DataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[ViewType.MenuActions.ItemTypeGuid].ID;

                wheres.Add(fullTextSearch.GetFulltextSearchSQL(userFilter, groupGuid, ViewType.RowKeyFieldName));
            }

            // Grid column filter
            if (!gridColumnFilters.IsEmpty())
            {
                // Filters are grouped by field. Within a field, selection filters take precedence
                // and produce one IN clause, for example "ISNULL(StatusId, 0) IN (3, 7)".
                foreach (var filters in gridColumnFilters.ToLookup(i => i.FieldName))
                {
                    var selectionFilters = filters.OfType<GridColumnSelectionItemFilter>().ToList();
                    if (selectionFilters.Count > 0)
                    {
                        wheres.Add("ISNULL(" + filters.Key + ", 0) IN (" + string.Join(", ", selectionFilters.Select(i => i.Value.Id)) + ")");
                    }
                    else
                    {
                        var fileTypeFilters = filters.OfType<GridColumnSelectionFileTypeFilter>().ToList();
                        if (fileTypeFilters.Count > 0)
                        {
                            // The chosen captions become quoted extensions, for example MS Word
                            // gives '.doc', '.docx'. When any match, the date, amount and number
                            // filters of that field are skipped by the continue.
                            var fileTypeFilter = GetFileExtensions(fileTypeFilters.Select(x => x.Value.Name));
                            if (fileTypeFilter.Any())
                            {
                                wheres.Add("ISNULL(" + filters.Key + ", 0) IN (" + string.Join(", ", fileTypeFilter.Select(x => "'" + x + "'")) + ")");
                                continue;
                            }
                        }

                        var dateFilters = filters.OfType<GridColumnDateFilter>().ToList();
                        if (dateFilters.Count > 0)
                        {
                            // Each date filter becomes a parenthesised range with only the bounds
                            // it has. Several date filters on one field are joined with OR inside
                            // one more pair of parentheses.
                            var dateFilter = dateFilters.Select(i =>
                            {
                                var list = new List<string>();

                                var interval = i.Value.GetInterval();
                                if (interval.Start != null)
                                {
                                    list.Add(i.FieldName + " >= " + DataProvider.Portal.DBHelper.GetTimeStamp(interval.Start.Value, Microsoft.VisualBasic.DateFormat.GeneralDate));
                                }

                                if (interval.End != null)
                                {
                                    list.Add(i.FieldName + " <= " + DataProvider.Portal.DBHelper.GetTimeStamp(interval.End.Value, Microsoft.VisualBasic.DateFormat.GeneralDate));
                                }

                                return "(" + string.Join(" AND ", list) + ")";
                            });

                            wheres.Add("(" + string.Join(" OR ", dateFilter) + ")");
                        }

                        var amountFilters = filters.OfType<GridColumnAmountFilter>().ToList();
                        if (amountFilters.Count > 0)
                        {
                            // Same scheme as dates, with invariant number formatting. Min 10 and
                            // Max 20 give "(Field >= 10 AND Field <= 20)". Each filter kind on a
                            // field adds its own clause, and the clauses are joined with AND.
                            var amountFilter = amountFilters.Select(i =>
                            {
                                var list = new List<string>();

                                if (i.Min != null)
                                {
                                    list.Add(i.FieldName + " >= " + i.Min.Value.ToString(CultureInfo.InvariantCulture));
                                }

                                if (i.Max != null)
                                {
                                    list.Add(i.FieldName + " <= " + i.Max.Value.ToString(CultureInfo.InvariantCulture));
                                }

                                return "(" + string.Join(" AND ", list) + ")";
                            });

                            wheres.Add("(" + string.Join(" OR ", amountFilter) + ")");
                        }

                        var numberFilters = filters.OfType<GridColumnNumberFilter>().ToList();
                        if (numberFilters.Count > 0)
                        {
                            var numberFilter = numberFilters.Select(i =>
                            {
                                var list = new List<string>();

                                if (i.From != null)
                                {
                                    list.Add(i.FieldName + " >= " + i.From.Value.ToString(CultureInfo.InvariantCulture));
                                }

                                if (i.To != null)
                                {
                                    list.Add(i.FieldName + " <= " + i.To.Value.ToString(CultureInfo.InvariantCulture));
                                }

                                return "(" + string.Join(" AND ", list) + ")";
                            });

                            wheres.Add("(" + string.Join(" OR ", numberFilter) + ")");
                        }
                    }
                }
            }

            // Order by
            var orders = new List<string>();

            if (!StringExtensions.IsEmpty(source.OrderSQLSection))
            {
                orders.Add(source.OrderSQLSection);
            }

            if (!sortedColumns.IsEmpty())
            {
                // User-sorted columns are appended in SortIndex order, each as "{FieldName}
                // {SortOrder}".
                foreach (var columnSortInfo in sortedColumns.OrderBy(i => i.SortIndex))
                {
                    orders.Add(string.Format("{0} {1}", columnSortInfo.FieldName, columnSortInfo.SortOrder));
                }
            }

            var order = new StringBuilder(string.Empty);
            if (orders.Count > 0)
            {
                // "ORDER BY " is written here only when every entry came from sortedColumns. When
                // the source supplied its own order section, it comes first and the keyword is not
                // added here.
                if (sortedColumns != null && sortedColumns.Count == orders.Count)
                {
                    order.Append("ORDER BY ");
                }

                order.Append(string.Join(", ", orders));
            }

            var variablesSql = new StringBuilder();
            // The current row limit is declared ahead of the source's own variables, so the custom
            // SQL sections can refer to @TopItemCount.
            variablesSql.AppendLine($"DECLARE @TopItemCount INT = {TopItemCount};");
            if (!StringExtensions.IsEmpty(source.VariablesSQLSection))
            {
                variablesSql.AppendLine(source.VariablesSQLSection);
            }

            return new CustomSQLInfo
            {
                VariablesSQLSection = variablesSql.ToString(),
                SelectSQLSection = source.SelectSQLSection,
                FromSQLSection = source.FromSQLSection,
                WhereSQLSection = string.Join(" AND ", wheres),
                OrderSQLSection = order.ToString()
            };
        }

        /// <summary>
        /// Получить SelectableItemInfo
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/></param>
        /// <returns>ICollection</returns>
        private ICollection<SelectableItemInfo> GetSelectableItems(IInteractive interactive, string boGuid)
        {
            // The list starts with a translated "Empty" entry whose Id is left at its default.
            // Item display text and picture keys follow, both read for the same cached ids.
            var list = new List<SelectableItemInfo>
                {
                    // empty
                    new SelectableItemInfo
                    {
                        Name = DataProvider.Portal.Translation.GetTranslationText("Empty"),
                    },
                };

            var newIds = DataProvider.Portal.Cache.GetCachedIDs(boGuid);
            var pictureKeys = businessItemTextService.GetItemsText(newIds, ItemCacheFormat.PictureKey);
            var items = businessItemTextService.GetItemsText(newIds, ItemCacheFormat.Medium)
               .Select(i => new SelectableItemInfo
               {
                   Id = i.Key,
                   Name = i.Value,
                   PictureKey = pictureKeys.TryGetValue(i.Key, out var value) ? value : null
               });
            list.AddRange(items);

            return list;
        }

        /// <summary>
        /// Возвращается список из типов файлов (Microsoft Word, Microsoft Excel, Изображения и проч..)
        /// </summary>
        private ICollection<SelectableItemInfo> GetSelectableFileTypes()
        {
            return new List<SelectableItemInfo>
                   {
                       new SelectableItemInfo
                       {
                           Name = MsWordCaption,
                           PictureKey = ".doc",
                       },
                       new SelectableItemInfo
                       {
                           Name = MsExcelCaption,
                           PictureKey = ".xls",
                       },
                       new SelectableItemInfo
                       {
                           Name = MsPowerPointCaption,
                           PictureKey = ".ppt",
                       },
                       new SelectableItemInfo
                       {
                           Name = ImagesCaption,
                           PictureKey = "picture",
                       },
                       new SelectableItemInfo
                       {
                           Name = PdfCaption,
                           PictureKey = ".pdf",
                       },
                       new SelectableItemInfo
                       {
                           Name = TextFileCaption,
                           PictureKey = ".txt",
                       },
                   };
        }

        /// <summary>
        /// Получить расширения файлов (.doc, .docx, .xls, .xlsx, ...) с учетом выбранного формата OOXML в фильтре (Microsoft Word, Microsoft Excel, Изображения и проч..)
        /// </summary>
        private IEnumerable<string> GetFileExtensions(IEnumerable<string> fileTypes)
        {
            // Maps the selected captions to their extensions. Unknown names are ignored, so ["MS
            // Word", "PDF"] gives .doc, .docx, .pdf.
            return new Dictionary<string, List<string>>
                   {
                       { MsWordCaption, new List<string> { ".doc", ".docx" } },
                       { MsExcelCaption, new List<string> { ".xls", ".xlsx" } },
                       { MsPowerPointCaption, new List<string> { ".ppt", ".pptx" } },
                       { ImagesCaption, new List<string> { ".jpg", ".tif", ".bmp", ".png", ".gif" } },
                       { PdfCaption, new List<string> { ".pdf" } },
                       { TextFileCaption, new List<string> { ".txt", ".csv" } },
                   }
                  .Where(x => fileTypes.Contains(x.Key))
                  .SelectMany(x => x.Value);
        }

        /// <summary>
        /// Добавить элементы MenuActions
        /// </summary>
        /// <param name="targetItems">Словарь групп</param>
        /// <param name="items">Элементы <see cref="MenuActionsBaseItemInfo"/></param>
        /// <param name="leafUris">Упорядоченный список Uri узлов, не содержащий повторяющихся подстрок (листья)</param>
        private void AddMenuActionItems(IDictionary<string, MenuActionsBaseItemInfo> targetItems, IEnumerable<MenuActionsBaseItemInfo> items, ICollection<string> leafUris)
        {
            // Merges item trees into targetItems recursively. Pages hold groups, and groups and
            // subs hold links. Existing nodes with the same URI are reused, and missing ones are
            // copied.
            foreach (var item in items)
            {
                // An item is kept only if some common leaf URI starts with its URI. A page
                // survives because a kept button lies below it, and leaves not in leafUris are
                // dropped.
                if (!leafUris.Any(i => i.StartsWith(item.URI)))
                {
                    continue;
                }

                switch (item)
                {
                    case MenuActionsPageInfo page:
                        {
                            MenuActionsPageInfo newPage = null;
                            if (!targetItems.TryGetValue(page.URI, out var targetItem))
                            {
                                newPage = new MenuActionsPageInfo
                                {
                                    URI = page.URI,
                                    Image = page.Image,
                                    LargeImage = page.LargeImage,
                                    Text = page.Text,
                                    Groups = new Dictionary<string, MenuActionsGroupInfo>()
                                };
                                targetItems.Add(newPage.URI, newPage);
                            }
                            else
                            {
                                newPage = targetItem as MenuActionsPageInfo;
                            }

                            var targetSubItems = newPage.Groups.ToDictionary(i => i.Value.URI, i => (MenuActionsBaseItemInfo)i.Value);
                            AddMenuActionItems(targetSubItems, page.Groups.Values, leafUris);

                            // After merging, the page's groups are keyed by URI, whatever keys
                            // they had before.
                            newPage.Groups = targetSubItems.ToDictionary(i => i.Key, i => i.Value as MenuActionsGroupInfo);
                            break;
                        }

                    case MenuActionsGroupInfo group:
                        {
                            MenuActionsGroupInfo newGroup = null;
                            if (!targetItems.TryGetValue(group.URI, out var targetItem))
                            {
                                newGroup = new MenuActionsGroupInfo
                                {
                                    URI = group.URI,
                                    AllowMinimize = group.AllowMinimize,
                                    AllowReduce = group.AllowReduce,
                                    Image = group.Image,
                                    LargeImage = group.LargeImage,
                                    Text = group.Text,
                                    Links = new Dictionary<string, IMenuActionsItemLink>()
                                };

                                targetItems.Add(newGroup.URI, newGroup);
                            }
                            else
                            {
                                newGroup = targetItem as MenuActionsGroupInfo;
                            }

                            var targetSubItems = newGroup.Links.ToDictionary(i => i.Value.URI, i => i.Value as MenuActionsBaseItemInfo);
                            AddMenuActionItems(targetSubItems, group.Links.Values.Cast<MenuActionsBaseItemInfo>(), leafUris);

                            newGroup.Links = targetSubItems.ToDictionary(i => i.Key, i => i.Value as IMenuActionsItemLink);
                            break;
                        }

                    case MenuActionsSubInfo sub:
                        {
                            MenuActionsSubInfo newSub = null;
                            if (!targetItems.TryGetValue(sub.URI, out var targetItem))
                            {
                                newSub = new MenuActionsSubInfo
                                {
                                    URI = sub.URI,
                                    Image = sub.Image,
                                    LargeImage = sub.LargeImage,
                                    Text = sub.Text,
                                    Links = new Dictionary<string, IMenuActionsItemLink>()
                                };

                                targetItems.Add(newSub.URI, newSub);
                            }
                            else
                            {
                                newSub = targetItem as MenuActionsSubInfo;
                            }

                            var targetSubItems = newSub.Links.ToDictionary(i => i.Key, i => i.Value as MenuActionsBaseItemInfo);
                            AddMenuActionItems(targetSubItems, sub.Links.Values.Cast<MenuActionsBaseItemInfo>(), leafUris);

                            newSub.Links = targetSubItems.ToDictionary(i => i.Key, i => i.Value as IMenuActionsItemLink);
                            break;
                        }

                    case MenuActionsCheckedButtonInfo button:
                        {
                            // The first button with a given URI wins, so the same action from
                            // several rows appears once.
                            if (targetItems.ContainsKey(button.URI))
                            {
                                break;
                            }

                            var newButton = new MenuActionsCheckedButtonInfo
                            {
                                URI = button.URI,
                                MenuItemFullKey = button.MenuItemFullKey,
                                ActionKey = button.ActionKey,
                                Image = button.Image,
                                LargeImage = button.LargeImage,
                                Text = button.Text,
                                Checked = button.Checked,
                                GroupIndex = button.GroupIndex,
                                Action = async (i, k, c) =>
                                {
                                    // The button acts on all stored selected items, then refreshes
                                    // the grid with isUpdated true.
                                    InvokeMenuAction(button.ActionKey, button.MenuItemFullKey);

                                    await Refresh(true);
                                }
                            };

                            targetItems.Add(newButton.URI, newButton);

                            break;
                        }

                    default:
                        {
                            // Any item that is not a page, group, sub or checked button is treated
                            // as a plain button.
                            var button = item as MenuActionsButtonInfo;
                            if (targetItems.ContainsKey(button.URI))
                            {
                                break;
                            }

                            var newButton = new MenuActionsButtonInfo
                            {
                                URI = button.URI,
                                MenuItemFullKey = button.MenuItemFullKey,
                                ActionKey = button.ActionKey,
                                Image = button.Image,
                                LargeImage = button.LargeImage,
                                Text = button.Text,
                                Action = async (i, k) =>
                                {
                                    InvokeMenuAction(button.ActionKey, button.MenuItemFullKey);

                                    await Refresh(true);
                                }
                            };

                            targetItems.Add(newButton.URI, newButton);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Вызвать действие меню
        /// </summary>
        /// <param name="actionKey">Ключ действия</param>
        /// <param name="menuItemFullKey">Ключ пункта меню</param>
        private void InvokeMenuAction(string actionKey, string menuItemFullKey)
        {
            foreach (var itemId in selectedItemUniqueIds)
            {
                // If the key names an ActionMenuItem, it is clicked once for each selected item
                // and the item is not opened.
                if (DataProvider.Menus.KeyExists(menuItemFullKey))
                {
                    var menu = DataProvider.Menus[menuItemFullKey];
                    if (menu is ActionMenuItem)
                    {
                        menu.Click();
                        continue;
                    }
                }

                // Items open as Normal unless the business object's action defines its own open
                // style.
                var openStyle = BusinessItem.OpenStyle.Normal;
                // The action's own open style is used when the business object defines that
                // action.
                var boInfo = DataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[itemId.Boid];

                if (boInfo.ActionInfos.KeyExists(actionKey))
                {
                    openStyle = boInfo.ActionInfos[actionKey].OpenStyle;
                }

                var item = DataProvider.Portal.OpenItem(itemId.Id, itemId.Boid, openStyle);
                try
                {
                    if (item.Actions.Exists(actionKey))
                    {
                        item.Actions[actionKey].Invoke(null);
                    }
                }
                finally
                {
                    // Whatever the action did, the item is saved if it has changes and then
                    // closed, unless the action already closed it.
                    if (!item.IsClosed)
                    {
                        if (item.NeedsSave())
                        {
                            item.Save();
                        }

                        item.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Получить Uri конечных элементов дерева
        /// </summary>
        /// <param name="items">Элементарные пункты меню</param>
        private IEnumerable<string> GetLeafUris(IEnumerable<MenuActionsBaseItemInfo> items)
        {
            // Walks the tree depth-first and yields the URI of every node that is not a page,
            // group or sub. Their repetition counts decide in GetPages which actions all rows
            // share.
            foreach (var item in items)
            {
                switch (item)
                {
                    case MenuActionsPageInfo page:
                        {
                            foreach (var id in GetLeafUris(page.Groups.Values))
                            {
                                yield return id;
                            }

                            break;
                        }

                    case MenuActionsGroupInfo group:
                        {
                            foreach (var id in GetLeafUris(group.Links.Values.Cast<MenuActionsBaseItemInfo>()))
                            {
                                yield return id;
                            }

                            break;
                        }

                    case MenuActionsSubInfo sub:
                        {
                            foreach (var id in GetLeafUris(sub.Links.Values.Cast<MenuActionsBaseItemInfo>()))
                            {
                                yield return id;
                            }

                            break;
                        }

                    default:
                        {
                            yield return item.URI;
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Добавить действия "Создавать"
        /// </summary>
        /// <param name="group">Группа MenuActionsGroupInfo</param>
        /// <param name="businessObjectInfos">Исходный биобъект</param>
        /// <param name="customCreateAction">Версия создания элемента из ViewType</param>
        private void AddHomeNewActions(MenuActionsGroupInfo group, BusinessObjectInfo[] businessObjectInfos, CreateItemActionInfo customCreateAction)
        {
            // One button per creatable type, sorted by caption. URI and link key both contain the
            // type's ID, keeping them unique within the group.
            foreach (var info in businessObjectInfos.OrderBy(i => i.CurrentCaption))
            {
                var action = new MenuActionsButtonInfo
                {
                    URI = $@"{group.URI}\CreateItem{info.ID}",
                    Image = DataProvider.Portal.Images.GetImage(info.PictureKey, new Size(16, 16), ImageCache.MatchingRule.BestMatch),
                    LargeImage = DataProvider.Portal.Images.GetImage(info.PictureKey, new Size(32, 32), ImageCache.MatchingRule.BestMatch),
                    Text = info.CurrentCaption,
                    Action = async (i, s) =>
                    {
                        // The view's custom create action replaces the default and receives the
                        // type GUID and the interactive.
                        if (customCreateAction != null)
                        {
                            customCreateAction.CustomAction(info.GUID, i);
                            await Task.CompletedTask;
                            return;
                        }

                        // The default opens the currently selected item on a worker thread,
                        // creates the new item of the chosen type from it and shows it. The opened
                        // item is closed in finally.
                        var newItem = await Task.Run(() => DataProvider.Portal.OpenItem(DataProvider.SelectedItem.Id, BusinessItem.OpenStyle.Normal, null));
                        try
                        {
                            newItem.CreateItem(info.GUID, false).Show();
                        }
                        finally
                        {
                            newItem.Close();
                        }
                    }
                };

                group.Links.Add($"CreateItem{info.ID}", action);
            }
        }

        /// <summary>
        /// Добавить действие "Удалить"
        /// </summary>
        /// <param name="group">Группа MenuActionsGroupInfo</param>
        /// <param name="selectedItemIds">Выделенные объекты</param>
        /// <param name="customDeleteAction">Версия удаления элемента из ViewType</param>
        private void AddHomeDeleteAction(MenuActionsGroupInfo group, ICollection<ItemUniqueId> selectedItemIds, DeleteItemActionInfo customDeleteAction)
        {
            // The button captures the id list given here, so it deletes the items that were
            // selected when the pages were built.
            var action = new MenuActionsButtonInfo
            {
                URI = group.URI + @"\DeleteItems",
                Image = DataProvider.Portal.Images.GetImage("Delete", new Size(16, 16), ImageCache.MatchingRule.BestMatch),
                LargeImage = DataProvider.Portal.Images.GetImage("Delete", new Size(32, 32), ImageCache.MatchingRule.BestMatch),
                Text = DataProvider.Portal.Translation.GetTranslationText("Delete"),
                Action = async (i, s) =>
                {
                    if (customDeleteAction != null)
                    {
                        customDeleteAction.CustomAction(selectedItemIds, i);
                        await Task.CompletedTask;
                        return;
                    }

                    // The prompt key depends on how many items are selected. Deletion goes ahead
                    // only on an explicit Yes.
                    var result = i.Ask(new AskInformationInfo<YesNoResult>
                    {
                        Title = "Delete",
                        Message = selectedItemIds.Count > 1 ? "BW2ItemsDeletePrompt" : "BW2ItemDeletePrompt"
                    });

                    if (result != YesNoResult.Yes)
                    {
                        return;
                    }

                    foreach (var id in selectedItemIds)
                    {
                        DataProvider.Portal.DeleteItem(id.Id, id.Boid);
                    }

                    await Task.CompletedTask;
                }
            };

            group.Links.Add("DeleteItems", action);
        }

        /// <summary>
        /// Получить DataRow
        /// </summary>
        /// <param name="id">Id нового айтема</param>
        /// <returns>Экземпляр <see cref="DataRow"/></returns>
        private async Task<DataRow> GetDataRow(long id)
        {
            // Loads the single row with the given key for autoupdate. Plain SQL is wrapped as a
            // subquery and filtered by the row key column.
            var sql = new StringBuilder();

            if (!(ViewType.SQL is CustomSQLInfo customSql))
            {
                sql.AppendLine($@"
SELECT *
FROM (");
                sql.AppendLine($@"{GetSql()}");
                sql.AppendLine($@"
) t
WHERE t.{ViewType.RowKeyFieldName} = {id}");
            }
            else
            {
                // For custom SQL the current search, filters, sort and row limit are applied
                // first, and the key condition is added after the WHERE section with AND.
                customSql = GetCustomSQL(customSql);
                if (!StringExtensions.IsEmpty(customSql.VariablesSQLSection))
                {
                    sql.AppendLine($"{customSql.VariablesSQLSection}");
                }

                sql.AppendLine($"{customSql.SelectSQLSection}");
                sql.AppendLine($"{customSql.FromSQLSection}");

                if (!StringExtensions.IsEmpty(customSql.WhereSQLSection))
                {
                    sql.AppendLine($"{customSql.WhereSQLSection}");
                    sql.Append(" AND ");
                }

                sql.AppendLine($"{ViewType.RowKeyFieldName} = {id}");

                if (!StringExtensions.IsEmpty(customSql.OrderSQLSection))
                {
                    sql.AppendLine($"{customSql.OrderSQLSection}");
                }
            }

            var textSql = DataProvider.GetSQL(new SQLInfo { Text = sql.ToString() });

            var table = (await DataProvider.GetTableAsync(textSql)).GetDataTable(string.Empty, true);

            ReplaceRtfToPlainText(table);

            // Returns null when no row matches. SingleOrDefault throws if more than one row has
            // the key.
            return table.Select().SingleOrDefault();
        }

        /// <summary>
        /// Инициализировать контрол группировки
        /// </summary>
        private void InitGrouping()
        {
            // Grouping is disabled only when the view explicitly sets IsGroupingDisabled to true.
            // Null leaves the view's default.
            if (!(ViewType.IsGroupingDisabled ?? false))
            {
                return;
            }

            View.DisableGrouping();
        }

        /// <summary>
        /// Инициализировать контрол множественного выделения
        /// </summary>
        private void InitMultiSelection()
        {
            // A null setting leaves the view's default selection mode unchanged.
            if (ViewType.IsMultiSelection == null)
            {
                return;
            }

            View.SetMultiSelection(ViewType.IsMultiSelection.Value);
        }

        /// <summary>
        /// Инициализировать меню
        /// </summary>
        private void InitMenuActions()
        {
            if (ViewType.MenuActions == null)
            {
                return;
            }

            View.InitMenuActions(this);
        }

        /// <summary>
        /// Gets a name of storage key of menu actions layout
        /// </summary>
        /// <returns>A name of storage key</returns>
        private string GetMenuActionsLayoutKey()
        {
            // Each preview name gets its own stored layout, so renaming a preview loses its saved
            // layout.
            return Preview.Name + "_GridMenuActionsLayoutKey";
        }

        #endregion

        /// <summary>
        /// The table accessor
        /// </summary>
        private class TableAccessor : OblaTec.BW2Browser.TimeZoneConversion.TableAccessor
        {
            /// <summary>
            /// The row
            /// </summary>
            private readonly DataRowView row;

            /// <summary>
            /// Initializes new instance of the <see cref="TableAccessor"/>
            /// </summary>
            /// <param name="row">The row</param>
            public TableAccessor(DataRowView row)
            {
                // Exposes a single grid row to the time zone context validator, which is asked for
                // row 0.
                this.row = row;
            }

            /// <summary>
            /// Check if property exists
            /// </summary>
            /// <param name="name">The name</param>
            public bool Exists(string name)
            {
                return row.Row.Table.Columns.Contains(name);
            }

            /// <summary>
            /// Gets the value
            /// </summary>
            /// <param name="index">The index</param>
            /// <param name="name">The name</param>
            public object GetValue(int index, string name)
            {
                // The index is ignored because only one row is wrapped. The value is looked up by
                // column name.
                return row[name];
            }

        }
    }
}
