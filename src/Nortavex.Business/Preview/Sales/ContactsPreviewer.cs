/*
 * Shows the account contacts that belong to the current record in a preview grid. GetGridInfo
 * builds the whole grid description in one pass: the column list, two dictionary filters, the row
 * key, menu-action settings, a click action and the sortable fields. It takes its query from
 * GetSQL. The id and BOID field names and ObjectInfo are read both by the grid settings and by the
 * query, so the same names appear in both. The grid and the SQL must agree on field names, because
 * every column's FieldName is also in the SELECT list.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using System.Collections.Generic;

namespace Nortavex.Business.Preview.Sales
{
    public class ContactsPreviewer : GridPreviewerBase
    {
        /// <summary>
        /// Assigns the widget and grid previewer to the properties inherited from
        /// GridPreviewerBase.
        /// </summary>
        public ContactsPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            Widget = widget;
            GridPreviewer = gridPreviewer;
        }

        /// <summary>
        /// Used in three places: GetSQL checks whether this is a BusinessObjectGroupInfo to choose
        /// which BOIDs to query, and its Guid becomes the menu actions' item type.
        /// </summary>
        protected override Constants.Info ObjectInfo
        {
            get { return Constants.Accounts.Groups.Contacts; }
        }

        /// <summary>
        /// The row key of the grid, the id field for menu actions and the id the open action reads.
        /// It must stay in the SELECT list of GetSQL.
        /// </summary>
        protected override string ItemIdFieldName
        {
            get { return "AccountContact_ID"; }
        }
        protected override string ItemBoidFieldName
        {
            get { return "AccountContact_BOID"; }
        }

        protected override string WidgetUserSettingsKey { get { return "ComtactsWidgetUserSettingsKey"; } }

        /// <summary>
        /// Builds the complete grid description each time it is called. The pieces are tied
        /// together only by field names, so renaming a field means changing the column, filter,
        /// action, sortable entry and SQL together.
        /// </summary>
        protected override ViewGridInfo GetGridInfo() { 


            // The first three entries are narrow picture columns, fixed at 27 pixels by equal
            // MinWidth and MaxWidth. They show an icon header instead of a translated caption. The
            // rest use CaptionKey, and Remarks gets a custom rtf format.
            var columns = new List<ViewColumnInfo>
            {
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_BOID",
                    CaptionPictureName = "table_columnheader_objecttype",
                    CacheFormatInfo = "picturename",
                    MinWidth = 27,
                    MaxWidth = 27
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Priority_Dimension_ID",
                    CaptionPictureName = "table_columnheader_priority",
                    CacheFormatInfo = "picturename",
                    MinWidth = 27,
                    MaxWidth = 27
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Flag_Dimension_ID",
                    CaptionPictureName = "table_columnheader_flag",
                    CacheFormatInfo = "picturename",
                    MinWidth = 27,
                    MaxWidth = 27
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Salutation",
                    CaptionKey = "AccountContact_Salutation"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Title",
                    CaptionKey = "AccountContact_Title"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_LastName",
                    CaptionKey = "AccountContact_LastName",
                    IsHyperLink = true
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_FirstName",
                    CaptionKey = "AccountContact_FirstName"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Department",
                    CaptionKey = "AccountContact_Department"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Function",
                    CaptionKey = "AccountContact_Function"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Email1",
                    CaptionKey = "AccountContact_Email1"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Phone1",
                    CaptionKey = "AccountContact_Phone1"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Mobile1",
                    CaptionKey = "AccountContact_Mobile1"
                },
                new ViewColumnInfo
                {
                    FieldName = "AccountContact_Remarks",
                    CaptionKey = "AccountContact_Remarks",
                    DisplayFormat = new DisplayFormatInfo
                    {
                        FormatString = "rtf",
                        FormatTypeName = "Custom"
                    }
                }
            };

            // The priority and flag columns hold dimension ids. Each is filtered as a dictionary
            // tied to the Priority or Flag object's Guid rather than by raw number.
            var filters = new List<ViewGridColumnFilterInfo>();

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "AccountContact_Priority_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Priority.Guid
            });

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "AccountContact_Flag_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
            });

            // Multi-selection is on, and the row key and menu action fields reuse the id and BOID
            // property values, so an override of those properties changes them all at once.
            var info=new ViewGridInfo
            {
                SQL = GetSQL(),
                Columns = columns,
                RowKeyFieldName = ItemIdFieldName,
                IsMultiSelection = true,
                MenuActions = new global::Nortavex.Previews.Models.MenuActionsInfo
                {
                    ItemBoidFieldName = ItemBoidFieldName,
                    ItemIdFieldName = ItemIdFieldName,
                    ItemTypeGuid = ObjectInfo.Guid
                }
            };
            info.Actions = new List<ActionInfo>();

            // A single click on a last-name cell opens the contact whose id is in ItemIdFieldName.
            // This matches the one column marked IsHyperLink.
            info.Actions.Add(new OpenItemActionInfo
            {
                EventName = "RowCellClickAction",
                EventFieldName = "AccountContact_LastName",
                Clicks = 1,
                OpenItemIdFieldName = ItemIdFieldName
            });

            info.Filters = filters;
            // Only priority, flag and last name can be sorted; other columns are left out of this
            // list.
            info.SortableFieldNames =new List<string>
                {
                    "AccountContact_Priority_Dimension_ID",
                    "AccountContact_Flag_Dimension_ID",
                    "AccountContact_LastName"
                }
            ;

            return info;


        }

        protected  CustomSQLInfo GetSQL(){

            // A group object contributes all its member ids, and any other object contributes only
            // its own Id. For example, a group with members 5 and 7 yields "IN (5, 7)", while a
            // plain object with Id 12 yields "IN (12)".
            IEnumerable<long> fromIds =
               ObjectInfo is Constants.BusinessObjectGroupInfo
                   ? (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds
                   : new long[] { ObjectInfo.Id };



            // The where clause keeps rows whose BOID is in the list and that are active. It then
            // appends Layout.LinkCondition as raw SQL after a trailing AND, so that condition must
            // be a complete boolean expression.
            return new CustomSQLInfo
            {
                SelectSQLSection =  @"
SELECT TOP (@TopItemCount)
 [AccountContact_ID],
 [AccountContact_BOID],
 [AccountContact_Flag_Dimension_ID],
 [AccountContact_Priority_Dimension_ID],
 [AccountContact_Salutation],
 [AccountContact_Title],
 [AccountContact_LastName],
 [AccountContact_FirstName],
 [AccountContact_Department],
 [AccountContact_Function],
 [AccountContact_Email1],
 [AccountContact_Phone1],
 [AccountContact_Mobile1],
 [AccountContact_Remarks]",
                FromSQLSection = @"
FROM [dbo].[terpAccountsContacts]",
                WhereSQLSection = @"
WHERE 
	[AccountContact_BOID] IN (" + string.Join(", ", fromIds) + @")
    AND [AccountContact_Active] = 1
	AND " + Layout.LinkCondition
    };

        }

    }
}
