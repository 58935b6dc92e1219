/*
 * Provides the shared grid and query for previews of sales documents. Subclasses pick the document
 * type through ObjectInfo and a settings key, and they can adjust columns or replace the query.
 * GetGridInfo builds the standard column list and hands it to InitViewColumns before anything else
 * reads it, so subclass changes reach the grid. It then adds filters, click actions and sortable
 * fields, and it calls GetSQL, which can also be overridden. The base query selects a few status
 * fields that no base column shows, so subclasses can add columns for them without touching the
 * SQL.
 */
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using System.Collections.Generic;

namespace Nortavex.Business.Preview.Sales
{
    public abstract class SalesBasePreviewer : GridPreviewerBase
    {

        /// <summary>
        /// Translation key for the date filter's form caption. It is looked up through the portal's
        /// translation service when the grid is built.
        /// </summary>
        private readonly string DateColumnFilterCaptionKey = "Due";

        /// <summary>
        /// Stores the widget and grid previewer on the base class. ObjectInfo and
        /// WidgetUserSettingsKey are supplied by the subclasses.
        /// </summary>
        public SalesBasePreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            Widget = widget;
            GridPreviewer = gridPreviewer;
        }

        protected override string ItemIdFieldName
        {
            get { return "SalesDocument_ID"; }
        }
        protected override string ItemBoidFieldName
        {
            get { return "SalesDocument_BOID"; }
        }

        /// <summary>
        /// Column order here is the order before InitViewColumns runs. Subclasses add entries after
        /// these or change them in place. After that point the list object is given to the grid
        /// unchanged.
        /// </summary>
        protected override ViewGridInfo GetGridInfo()
        {


            List<ViewColumnInfo> columns = new List<ViewColumnInfo>
            {
                new ViewColumnInfo
                {
                    // Priority and flag are fixed 27-pixel picture columns. Number, contact,
                    // project and personnel are hyperlinks, and each has a matching open action
                    // below.
                    FieldName = "SalesDocument_Priority_Dimension_ID",
                    CaptionPictureName = "table_columnheader_priority",
                    CacheFormatInfo = "picturename",
                    MinWidth = 27,
                    MaxWidth = 27
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Flag_Dimension_ID",
                    CaptionPictureName = "table_columnheader_flag",
                    CacheFormatInfo = "picturename",
                    MinWidth = 27,
                    MaxWidth = 27
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Number",
                    CaptionKey = "*_Number",
                    IsHyperLink = true
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Date",
                    CaptionKey = "Date"
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_AccountContact_ID",
                    CaptionKey = "Contact",
                    CacheFormatInfo = "Medium",
                    IsHyperLink = true
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Subject",
                    CaptionKey = "Subject"
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Currency_ID",
                    CaptionKey = "*_Currency_ID",
                    CacheFormatInfo = "Short"
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_AmountTotal",
                    CaptionKey = "Amount",
                    DisplayFormat = new DisplayFormatInfo
                    {
                        FormatTypeName = "Numeric",
                        FormatString = "n2"
                    }
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Edit_Status_Dimension_ID",
                    CaptionKey = "*Document_Edit_Status_Dimension_ID",
                    CacheFormatInfo = "Medium"
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Project_ID",
                    CaptionKey = "Project",
                    CacheFormatInfo = "Medium",
                    IsHyperLink = true
                },
                new ViewColumnInfo
                {
                    FieldName = "SalesDocument_Personnel_ID",
                    CaptionKey = "SalesDocument_Personnel_ID",
                    CacheFormatInfo = "Medium",
                    IsHyperLink = true
                }
            };

            // Runs after the base columns exist but before the grid info is built, so a subclass
            // can append columns or repoint a FieldName. The base version changes nothing.
            InitViewColumns(columns);

            List<ViewGridColumnFilterInfo> filters = new List<ViewGridColumnFilterInfo>();

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "SalesDocument_Priority_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Priority.Guid
            });

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "SalesDocument_Flag_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
            });

            // Number and date filters take their form captions from translated text, while the
            // dictionary filters are bound to the Priority and Flag objects.
            filters.Add(new ViewGridColumnNumberFilterInfo
            {
                FieldName = "SalesDocument_Number",
                FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("*_Number")
            });

            // Filters by date only, without time. Since default(DateFilterOptions) is zero, the
            // Options value comes out as Interval alone.
            filters.Add(new ViewGridColumnDateFilterInfo
            {
                FieldName = "SalesDocument_Date",
                WithTime = false,
                FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateColumnFilterCaptionKey),
                Options = default(DateFilterOptions)
                    | default(DateFilterOptions)
                    | default(DateFilterOptions)
                    | default(DateFilterOptions)
                    | DateFilterOptions.Interval
            });

            // Row key and menu fields are written as literals here, not read from ItemIdFieldName
            // and ItemBoidFieldName. An override of those properties would not change them.
            var gridInfo = new ViewGridInfo
            {
                SQL = GetSQL(),
                Columns = columns,
                RowKeyFieldName = "SalesDocument_ID",
                IsMultiSelection = true,
                MenuActions = new global::Nortavex.Previews.Models.MenuActionsInfo
                {
                    ItemBoidFieldName = "SalesDocument_BOID",
                    ItemIdFieldName = "SalesDocument_ID",
                    ItemTypeGuid = ObjectInfo.Guid
                }
            };

            gridInfo.Actions = new List<ActionInfo>();

            // Each open action fires on one click in its column and opens the id held in that same
            // column. The number cell opens the document itself; the other three open the contact,
            // project or person it refers to.
            gridInfo.Actions.Add(new OpenItemActionInfo
            {
                EventName = "RowCellClickAction",
                EventFieldName = "SalesDocument_Number",
                Clicks = 1,
                OpenItemIdFieldName = "SalesDocument_ID"
            });
            gridInfo.Actions.Add(new OpenItemActionInfo
            {
                EventName = "RowCellClickAction",
                EventFieldName = "SalesDocument_AccountContact_ID",
                Clicks = 1,
                OpenItemIdFieldName = "SalesDocument_AccountContact_ID"
            });
            gridInfo.Actions.Add(new OpenItemActionInfo
            {
                EventName = "RowCellClickAction",
                EventFieldName = "SalesDocument_Project_ID",
                Clicks = 1,
                OpenItemIdFieldName = "SalesDocument_Project_ID"
            });
            gridInfo.Actions.Add(new OpenItemActionInfo
            {
                EventName = "RowCellClickAction",
                EventFieldName = "SalesDocument_Personnel_ID",
                Clicks = 1,
                OpenItemIdFieldName = "SalesDocument_Personnel_ID"
            });

            gridInfo.Filters = filters;
            // Five fields are sortable; the contact, subject, currency, status, project and
            // personnel columns are not.
            gridInfo.SortableFieldNames = new List<string>
                {
                    "SalesDocument_Priority_Dimension_ID",
                    "SalesDocument_Flag_Dimension_ID",
                    "SalesDocument_Number",
                    "SalesDocument_Date",
                    "SalesDocument_AmountTotal"
                }
            ;

            return gridInfo;
        }

        protected virtual void InitViewColumns(List<ViewColumnInfo> columns)
        {

        }

        /// <summary>
        /// The ids come from ObjectInfo in the same way as for contacts: group member ids or the
        /// single object Id. string.Format inserts the id list, the id of the deleted edit status
        /// and Layout.LinkCondition. The doubled braces become single braces after formatting, so
        /// the query keeps the literal placeholder text inside square brackets. Documents in the
        /// deleted edit status are excluded. The company condition comes from that placeholder,
        /// which is not filled in here.
        /// </summary>
        protected virtual CustomSQLInfo GetSQL()
        {

            IEnumerable<long> fromIds =
               ObjectInfo is Constants.BusinessObjectGroupInfo
                   ? (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds
                   : new long[] { ObjectInfo.Id };



            return new CustomSQLInfo
            {
                SelectSQLSection =  @"
SELECT TOP (@TopItemCount)
      [SalesDocument_ID]
    , [SalesDocument_BOID]
    , [SalesDocument_Priority_Dimension_ID]
    , [SalesDocument_Flag_Dimension_ID]
    , [SalesDocument_Number]
    , [SalesDocument_Date]
    , [SalesDocument_AccountContact_ID]
    , [SalesDocument_Subject]
    , [SalesDocument_Personnel_ID]
    , [SalesDocument_Currency_ID]
    , [SalesDocument_AmountTotal]
    , [SalesDocument_Edit_Status_Dimension_ID]
    , [SalesDocument_Invoice_Status_Dimension_ID]
    , [SalesDocument_Delivery_Status_Dimension_ID]
    , [SalesDocument_Project_ID]",
                FromSQLSection = @"
FROM dbo.terpSalesDocuments",
                WhereSQLSection = string.Format(@"
WHERE 
	SalesDocument_BOID IN ({0})
    AND SalesDocument_Edit_Status_Dimension_ID <> {1}
    AND ([{{SQLTemplate.SalesDocuments.WhereCompanyAllowSales}}])
	AND {2}", string.Join(", ", fromIds), Constants.Sales.Dimensions.EditStatusDeleted.Id, Layout.LinkCondition)
    };



        }

    }
}
