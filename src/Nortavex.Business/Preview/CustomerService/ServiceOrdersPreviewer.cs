/*
 * Builds the grid description for the list of service-order cases: its columns, filters,
 * cell-click open actions, sortable fields and a query split into SELECT, FROM and WHERE sections.
 * The settings key, ID and BOID field names and ObjectInfo are overrides of the base class.
 * GetGridInfo calls GetSQL, and GetSQL uses ObjectInfo to decide which case BOIDs to match. The ID
 * and BOID field names feed the row key, the menu actions and two of the open actions, so they
 * must name columns that the SELECT list returns.
 */
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using static Nortavex.Business.Constants;
using Constants = Nortavex.Business.Constants;
using FieldNames = Nortavex.Business.Constants.CustomerServices.Fields;
using ObjectsProject = Nortavex.Business.Constants.Common.Objects;

namespace Nortavex.Business.Preview.CustomerService
{
    /// <summary>
    /// Lists the service order cases linked to the current record; all of its actions use the
    /// default open handling.
    /// </summary>
    public class ServiceOrdersPreviewer : GridPreviewerBase
    {
        /// <summary>
        /// As in the appointments list, the date filter is captioned with the shared "Due" key.
        /// </summary>
        private readonly string DateColumnFilterCaptionKey = Constants.Common.Objects.Due.Key;

        /// <summary>
        /// The template previewer is accepted but not stored.
        /// </summary>
        public ServiceOrdersPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            // Widget and GridPreviewer are assigned in the constructor body, and no base
            // constructor takes them, unlike the appointments previewer.
            Widget = widget;
            GridPreviewer = gridPreviewer;
        }

        protected override string WidgetUserSettingsKey { get { return Constants.CustomerServices.ServiceOrders.WidgetUserSettingsKey; } }

        /// <summary>
        /// Case_ID is the row key, the menu-action item ID and the open-item field for clicks on
        /// the number and subject cells, so it must stay in the SELECT list.
        /// </summary>
        protected override string ItemIdFieldName { get { return Constants.CustomerServices.Fields.Case_ID; } }

        protected override string ItemBoidFieldName { get { return Constants.CustomerServices.Fields.Case_BOID; } }

        /// <summary>
        /// When this info is a BusinessObjectGroupInfo, GetSQL matches every one of its MemberIds;
        /// otherwise it matches only its own Id.
        /// </summary>
        protected override Constants.Info ObjectInfo { get { return Constants.CustomerServices.Groups.ServiceOrder; } }

        protected override ViewGridInfo GetGridInfo() {
            // The columns marked as hyperlinks are the ones that have a single-click open action
            // registered below.
            List<ViewColumnInfo> columns = new List<ViewColumnInfo> {
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Priority_Dimension_ID, CaptionPictureName = Constants.Preview.Images.TableColumnHeaderPriority, CacheFormatInfo = DisplayFormat.Types.Info.PictureName, MinWidth = 27, MaxWidth = 27},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Flag_Dimension_ID, CaptionPictureName = Constants.Preview.Images.TableColumnHeaderFlag, CacheFormatInfo = DisplayFormat.Types.Info.PictureName, MinWidth = 27, MaxWidth = 27},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Number, CaptionKey = "*_Number", IsHyperLink = true},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_ReportedDate, CaptionKey = Constants.Common.Objects.Date.Key },
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_AccountContact_ID, CaptionKey = Constants.Common.Objects.Contact.Key, CacheFormatInfo = Constants.CacheFormats.Medium, IsHyperLink = true},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Subject, CaptionKey = "Subject", IsHyperLink = true},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Status_Dimension_ID, CaptionKey = "*Document_Edit_Status_Dimension_ID", CacheFormatInfo = Constants.CacheFormats.Medium},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_Project_ID, CaptionKey = ObjectsProject.Project.Key, CacheFormatInfo = Constants.CacheFormats.Medium, IsHyperLink = true},
                                new ViewColumnInfo {FieldName = Constants.CustomerServices.Fields.Case_AssignedTo_Personnel_ID, CaptionKey = "*_Responsible_Personnel_ID", CacheFormatInfo = Constants.CacheFormats.Medium, IsHyperLink = true},
                            };
            // The filter list is built on its own and reaches the grid only when it is assigned to
            // gridInfo.Filters further down.
            List<ViewGridColumnFilterInfo> filters = new List<ViewGridColumnFilterInfo>();
            // The priority and flag filters are dictionary filters, each tied to its business
            // object's guid, so their choices come from those objects rather than from the column
            // values.
            filters.Add(new ViewGridColumnDictionaryFilterInfo { FieldName = Constants.CustomerServices.Fields.Case_Priority_Dimension_ID, BusinessObjectGuid = Constants.Common.Objects.Priority.Guid });
            filters.Add(new ViewGridColumnDictionaryFilterInfo { FieldName = Constants.CustomerServices.Fields.Case_Flag_Dimension_ID, BusinessObjectGuid = Constants.Common.Objects.Flag.Guid });
            // The number filter's caption uses the same "*_Number" key as the Number column
            // caption, and it is translated once, when the grid info is built.
            filters.Add(new ViewGridColumnNumberFilterInfo { FieldName = Constants.CustomerServices.Fields.Case_Number, FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("*_Number") });
            // The reported-date filter compares dates only and offers year, month and week
            // grouping.
            filters.Add(new ViewGridColumnDateFilterInfo{ FieldName = Constants.CustomerServices.Fields.Case_ReportedDate, WithTime = false, FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateColumnFilterCaptionKey), Options = default(DateFilterOptions) | default(DateFilterOptions) | default(DateFilterOptions)});
            // With multi-selection on, several cases can be selected at once, and the menu actions
            // read Case_ID and Case_BOID from each selected row.
            ViewGridInfo gridInfo = new ViewGridInfo
            {
                SQL = GetSQL(),
                Columns = columns,
                RowKeyFieldName = ItemIdFieldName,
                IsMultiSelection = true,
                MenuActions = new MenuActionsInfo { ItemIdFieldName = ItemIdFieldName, ItemBoidFieldName = ItemBoidFieldName, ItemTypeGuid = ObjectInfo.Guid },
            };
            // Only open actions are registered on this grid, with no create or delete action and
            // no CustomAction, unlike the product-lines list.
            gridInfo.Actions = new List<ActionInfo>();
            // Clicking the number or the subject opens the case itself. Clicking the contact,
            // project or personnel cells opens the record whose ID is held in that field, so those
            // columns must stay in the SELECT list.
            gridInfo.Actions.Add(new OpenItemActionInfo { EventName = Constants.Events.RowCellClickAction, EventFieldName = Constants.CustomerServices.Fields.Case_Number, Clicks = 1, OpenItemIdFieldName = ItemIdFieldName});
            gridInfo.Actions.Add(new OpenItemActionInfo { EventName = Constants.Events.RowCellClickAction, EventFieldName = Constants.CustomerServices.Fields.Case_Subject, Clicks = 1, OpenItemIdFieldName = ItemIdFieldName});
            // Here OpenItemIdFieldName is the contact field itself, so the ID held in that cell
            // picks the record to open instead of the case.
            gridInfo.Actions.Add(new OpenItemActionInfo { EventName = Constants.Events.RowCellClickAction, EventFieldName = Constants.CustomerServices.Fields.Case_AccountContact_ID, Clicks = 1, OpenItemIdFieldName = Constants.CustomerServices.Fields.Case_AccountContact_ID});
            // Works the same way for the project field: the project ID in the clicked cell is what
            // gets opened.
            gridInfo.Actions.Add(new OpenItemActionInfo { EventName = Constants.Events.RowCellClickAction, EventFieldName = Constants.CustomerServices.Fields.Case_Project_ID, Clicks = 1, OpenItemIdFieldName = Constants.CustomerServices.Fields.Case_Project_ID});
            gridInfo.Actions.Add(new OpenItemActionInfo { EventName = Constants.Events.RowCellClickAction, EventFieldName = Constants.CustomerServices.Fields.Case_AssignedTo_Personnel_ID, Clicks = 1, OpenItemIdFieldName = Constants.CustomerServices.Fields.Case_AssignedTo_Personnel_ID});
            // The filters built above are attached here, after the actions, and before the
            // sortable fields are set.
            gridInfo.Filters = filters;
            // Sorting is offered only on these four fields; other columns cannot be sorted.
            gridInfo.SortableFieldNames = new List<string> {
                Constants.CustomerServices.Fields.Case_Priority_Dimension_ID,
                Constants.CustomerServices.Fields.Case_Flag_Dimension_ID,
                Constants.CustomerServices.Fields.Case_Number,
                Constants.CustomerServices.Fields.Case_ReportedDate
            };
            // The returned description carries the query from GetSQL, the nine columns, five open
            // actions, four filters and the four sortable fields.
            return gridInfo;
        }

        /// <summary>
        /// GetSQL is virtual, so a subclass can replace the query, but the SELECT must still return
        /// every field that the columns, actions, filters and row key name.
        /// </summary>
        protected virtual CustomSQLInfo GetSQL()
        {
            // For example, with MemberIds 3 and 7 the WHERE clause reads "IN (3, 7)". With a plain
            // object whose Id is 5, it reads "IN (5)".
            IEnumerable<long> memberIds = ObjectInfo is Constants.BusinessObjectGroupInfo group ? group.MemberIds : new[] { ObjectInfo.Id };

            // TOP (@TopItemCount) caps the row count with a parameter whose value is bound outside
            // this method. Layout.LinkCondition is joined with AND, so it must be a complete
            // condition on its own.
            return new CustomSQLInfo
                   {
                       SelectSQLSection = $@"
SELECT TOP (@TopItemCount)
      [{FieldNames.Case_ID}]
    , [{FieldNames.Case_BOID}]
    , [{FieldNames.Case_Priority_Dimension_ID}]
    , [{FieldNames.Case_Flag_Dimension_ID}]
    , [{FieldNames.Case_Number}]
    , [{FieldNames.Case_ReportedDate}]
    , [{FieldNames.Case_AccountContact_ID}]
    , [{FieldNames.Case_Subject}]
    , [{FieldNames.Case_AssignedTo_Personnel_ID}]
    , [{FieldNames.Case_Status_Dimension_ID}]
    , [{FieldNames.Case_Project_ID}]",

                       FromSQLSection = $@"
FROM dbo.terpCases",

                       WhereSQLSection = $@"
WHERE 
	{FieldNames.Case_BOID} IN ({string.Join(", ", memberIds)})
	AND {Layout.LinkCondition}"
                   };
        }
    }
}
