/*
 * Builds a two-part activities widget: a grid listing activities and a template preview that shows
 * the focused one. InitPreviewer reads the layout, sets up the grid with a generated SQL query and
 * column set, creates the activities data provider for the template, and subscribes to item
 * updates; it must run before focus changes or update events arrive, because those use the
 * provider it creates. Moving the grid focus stores the row's ids in that provider and refreshes
 * the template, while an update event refreshes it only for the selected item. Subclasses supply
 * the object, the extra SQL, the template code and any extra columns and filters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;

using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.Application;

using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Controls.Preview.Activity;
using Nortavex.ObjectModel;
using Nortavex.Previews;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using Nortavex.Utils;

namespace Nortavex.Business.Preview.Activity
{
    public class GridLayoutInfo
    {
        public string LinkCondition { get; set; }
    }

    /// <summary>
    /// Subclasses fill in the abstract SQL fragments, template code, object info and column and
    /// filter hooks; the shared grid layout, query and event wiring stay here.
    /// </summary>
    public abstract class ActivitiesPreviewer
        : PreviewerBase<object, IActivitiesWidget, ViewCustomInfo>, IWidgetController
    {
        protected abstract string WidgetUserSettingsKey { get; }
        protected abstract string ActivitiesPreviewTemplateCode { get; }
        protected abstract Constants.Info ObjectInfo { get; }
        protected abstract string SelectSqlExpression { get; }
        protected abstract string JoinSqlExpression { get; }

        /// <summary>
        /// Set once in InitPreviewer and read by GetSQL, so the link condition is fixed for the
        /// previewer's lifetime.
        /// </summary>
        protected ActivityLayoutInfo ActivityLayout { get; private set; }

        private readonly IActivitiesWidget widget;
        private readonly IGridPreviewer gridPreviewer;
        private readonly ITemplatePreviewer templatePreviewer;
        /// <summary>
        /// Not readonly because it can only be built in InitPreviewer, once DataProvider is
        /// available; it is null before then.
        /// </summary>
        private ActivitiesDataProvider activitiesDataProvider;

        /// <summary>
        /// Used as both minimum and maximum width, so the icon columns keep a fixed 27-pixel width.
        /// </summary>
        private const int PictureColumnSize = 27;

        public ActivitiesPreviewer(IActivitiesWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            this.widget = widget;
            this.gridPreviewer = gridPreviewer;
            this.templatePreviewer = templatePreviewer;
        }

        /// <summary>
        /// Items that are not DataRowView, including null, leave both ids at 0, which
        /// GetEmbeddedImages treats as "nothing selected" and answers with null.
        /// </summary>
        public async Task ChangeFocusedItem(OblaTec.BW2Browser.IInteractive interactive, object item)
        {
            var row = item as DataRowView;
            var activityId = 0L;
            var activityBoid = 0L;
            if (row != null)
            {
                activityId = Convert.ToInt64(row["Activity_ID"]);
                activityBoid = Convert.ToInt64(row["Activity_BOID"]);
            }
            // The selection must be stored before the refresh, because the template reads it
            // through the data provider.
            activitiesDataProvider.SetSelectedItem(new ItemUniqueId(activityId, activityBoid));
            await templatePreviewer.Refresh(false);
        }

        public IGridView GetGridView(Color backColor)
        {
            gridPreviewer.GetControl(backColor); // should initializes grid and inner grid database view record
            return gridPreviewer.GetGridView();
        }

        public Control GetPreviewControl(Color backColor)
        {
            return templatePreviewer.GetControl(backColor);
        }

        /// <summary>
        /// Write is called after SetValue, so each call ends by writing the settings store.
        /// </summary>
        public void SaveUserSettings(string userSettingsValue)
        {
            if (userSettingsValue.IsEmpty() && DataProvider.UserSettings.KeyExists(WidgetUserSettingsKey))
                DataProvider.UserSettings.RemoveValue(WidgetUserSettingsKey);

            DataProvider.UserSettings.SetValue(WidgetUserSettingsKey, userSettingsValue);
            DataProvider.UserSettings.Write();
        }

        /// <summary>
        /// Returns null rather than an empty string when the key has never been saved.
        /// </summary>
        public string GetUserSettings()
        {
            if (!DataProvider.UserSettings.KeyExists(WidgetUserSettingsKey))
                return null;

            return DataProvider.UserSettings.GetString(WidgetUserSettingsKey);
        }

        /// <summary>
        /// The base initialisation runs first because ViewType, Preview and DataProvider are read
        /// below.
        /// </summary>
        protected override void InitPreviewer()
        {
            base.InitPreviewer();

            // Without a custom layout the condition " 1 = 0 " is used, which is always false, so
            // the grid query returns no rows.
            ActivityLayout =
                ViewType.CustomLayoutInfo != null
                    ? ViewType.CustomLayoutInfo.OuterXml.Deserialize<ActivityLayoutInfo>()
                    : new ActivityLayoutInfo { LinkCondition = " 1 = 0 " };

            // The grid shares the widget's DataProvider and caption but is given the generated
            // grid view type instead of the widget's own.
            gridPreviewer.Init(DataProvider,
                               new PreviewInfo
                               {
                                   CaptionKey = Preview.CaptionKey,
                                   ImageName = Preview.ImageName,
                                   Name = Preview.Name,
                                   ViewType = GetGridInfo(),
                               });

            // The template previewer gets its own provider wrapping DataProvider, so that
            // selection and embedded images are kept apart from the grid.
            activitiesDataProvider = new ActivitiesDataProvider(DataProvider);
            templatePreviewer.Init(activitiesDataProvider,
                                   new PreviewInfo
                                   {
                                       Name = GetType().Name,
                                       CaptionKey = "Preview",
                                       ImageName = "PrintPreview",
                                       ViewType = new ViewTemplateInfo { Code = ActivitiesPreviewTemplateCode },
                                   });

            // The handler is detached in OnClose; without that, the application event would keep
            // this previewer reachable after it closes.
            DataProvider.Portal.Application.ItemEventUpdated += OnItemEventUpdated;
        }

        /// <summary>
        /// Compares only the numeric Id, not the BOID, so any update to an item with the selected
        /// Id triggers a full template refresh.
        /// </summary>
        private void OnItemEventUpdated(ItemEventArgs e)
        {
            if (activitiesDataProvider.SelectedItem.Id != e.ItemId.Id)
                return;

            templatePreviewer.Refresh(true);
        }

        public override void OnClose()
        {
            // Detached before the child previewers close, so no refresh can reach a closed
            // template.
            DataProvider.Portal.Application.ItemEventUpdated -= OnItemEventUpdated;

            gridPreviewer.OnClose();
            templatePreviewer.OnClose();
            base.OnClose();
        }

        public override void OnSaveLayout()
        {
            base.OnSaveLayout();
            gridPreviewer.OnSaveLayout();
            templatePreviewer.OnSaveLayout();
        }

        /// <summary>
        /// Only the grid is refreshed here; the template follows the grid through ChangeFocusedItem
        /// and update events.
        /// </summary>
        public override async Task Refresh(bool isUpdated)
        {
            await base.Refresh(isUpdated);
            await gridPreviewer.Refresh(isUpdated);
        }

        /// <summary>
        /// The injected widget is initialised with this previewer as its controller and returned as
        /// is, so the same instance is reused on each call.
        /// </summary>
        protected override IActivitiesWidget CreateViewControl(Color backColor)
        {
            widget.Init(backColor, this);

            return widget;
        }
        /// <summary>
        /// There is no model of its own; data reaches the view through the grid and template
        /// previewers.
        /// </summary>
        protected override async Task<object> GetModel()
        {
            return await Task.FromResult<object>(null);
        }

        protected abstract void InitViewColumns(List<ViewColumnInfo> columns);
        protected abstract void InitViewFilters(List<ViewGridColumnFilterInfo> filters);

        /// <summary>
        /// Builds the grid definition: seven base columns, three dictionary filters, the SQL, the
        /// row key and a single-click open action.
        /// </summary>
        private ViewGridInfo GetGridInfo()
        {
            // The five icon columns come first, with fixed widths, followed by the subject and the
            // start date.
            var columns = new List<ViewColumnInfo>
            {
                new ViewColumnInfo
                {
                    FieldName = "Activity_Icon_Dimension_ID",
                    CaptionPictureName = "table_columnheader_objecttype",
                    CacheFormatInfo = "picturename",
                    MinWidth = PictureColumnSize,
                    MaxWidth = PictureColumnSize
                },
                new ViewColumnInfo
                {
                    FieldName = "Activity_Flag_Dimension_ID",
                    CaptionPictureName = "table_columnheader_flag",
                    CacheFormatInfo = "picturename",
                    MinWidth = PictureColumnSize,
                    MaxWidth = PictureColumnSize
                },
                new ViewColumnInfo
                {
                    FieldName = "Activity_Priority_Dimension_ID",
                    CaptionPictureName = "table_columnheader_priority",
                    CacheFormatInfo = "picturename",
                    MinWidth = PictureColumnSize,
                    MaxWidth = PictureColumnSize
                },
                new ViewColumnInfo
                {
                    FieldName = "HasAttachmentsImageName",
                    CaptionPictureName = "table_columnheader_attachment",
                    CacheFormatInfo = "image",
                    MinWidth = PictureColumnSize,
                    MaxWidth = PictureColumnSize
                },
                new ViewColumnInfo
                {
                    FieldName = "Activity_Private_Dimension_ID",
                    CaptionPictureName = "table_columnheader_private",
                    CacheFormatInfo = "picturename",
                    MinWidth = PictureColumnSize,
                    MaxWidth = PictureColumnSize
                },
                new ViewColumnInfo
                {
                    FieldName = "Activity_Subject",
                    CaptionKey = "Activity_Subject",
                    IsHyperLink = true
                },
                new ViewColumnInfo
                {
                    FieldName = "Activity_DateStart",
                    CaptionKey = "Activity_DateStart"
                }
            };

            // Runs after the base columns are built, so subclasses can append columns to the list
            // or change it.
            InitViewColumns(columns);

            // Each filter ties a column to the business object whose dictionary provides its
            // filter values.
            var filters = new List<ViewGridColumnFilterInfo>
            {
                new ViewGridColumnDictionaryFilterInfo
                {
                    FieldName = "Activity_Flag_Dimension_ID",
                    BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
                },
                new ViewGridColumnDictionaryFilterInfo
                {
                    FieldName = "Activity_Priority_Dimension_ID",
                    BusinessObjectGuid = Constants.Common.Objects.Priority.Guid
                },
                new ViewGridColumnDictionaryFilterInfo
                {
                    FieldName = "Activity_Private_Dimension_ID",
                    BusinessObjectGuid = Constants.Common.Objects.Security.Guid
                }
            };

            // Subclasses get the filter list after the base filters are in place, just as with
            // columns.
            InitViewFilters(filters);

            // RowKeyFieldName and the menu id fields use Activity_ID and Activity_BOID, the same
            // columns ChangeFocusedItem reads from the focused row; renaming them in the SQL would
            // break both.
            return new ViewGridInfo
            {
                SQL = GetSQL(), // from where all data will be loaded to the grid
                Columns = columns, // columns to be displayed in the grid
                RowKeyFieldName = "Activity_ID", // The name of the primary key. Identifies an item.
                IsMultiSelection = true,
                MenuActions = new MenuActionsInfo
                {
                    ItemBoidFieldName = "Activity_BOID", // The name of the column that holds item BOID.
                    ItemIdFieldName = "Activity_ID", // The name of the column that holds item ID.
                    ItemTypeGuid = ObjectInfo.Guid // The Guid of the object that this template is attached to. Used to extract a proper menu to this item.
                },
                Actions = new List<ActionInfo>
                {
                    new OpenItemActionInfo
                    {
                        EventName = "RowCellClickAction",
                        EventFieldName = "Activity_Subject",
                        Clicks = 1,
                        OpenItemIdFieldName = "Activity_ID"
                    }
                },
                Filters = filters,
                SortableFieldNames = new List<string> { "Activity_Subject", "Activity_DateStart", "Activity_DateEnd" }
            };
        }

        /// <summary>
        /// Joins the select, from and where sections; subclasses add select columns and joins
        /// through SelectSqlExpression and JoinSqlExpression.
        /// </summary>
        private CustomSQLInfo GetSQL()
        {
            var whereSQLFilter = DataProvider.GetSQL(new TemplateSQLInfo { Text = "[{SQLTemplate.Activities.WhereHidePrivate}]" });
            // A group object lists all its member BOIDs; a single object gives one, so a group
            // with members 5 and 7 yields "IN (5, 7)".
            var boids = ObjectInfo is Constants.BusinessObjectGroupInfo ? ((Constants.BusinessObjectGroupInfo)ObjectInfo).MemberIds : new [] { ObjectInfo.Id };

            // For inbox e-mail icons, ABS(x) - ABS(x) is 0 when a read row is joined and NULL when
            // it is not, so the expression gives the read icon id or, through ISNULL, the unread
            // one; the outer ISNULL falls back to the BOID when the icon is null.
            var customSql = new CustomSQLInfo
            {
                // ReSharper disable once UseStringInterpolation
                SelectSQLSection = string.Format(@"
SELECT TOP (@TopItemCount)
	  a.[Activity_ID]
    , a.[Activity_BOID]
	, ISNULL(
        CASE a.[Activity_Icon_Dimension_ID]
            WHEN {0} THEN ISNULL(ABS(ir.[ItemRead_Item_ID]) - ABS(ir.[ItemRead_Item_ID]) + {1}, {2})
            ELSE a.[Activity_Icon_Dimension_ID]
        END, a.[Activity_BOID]) AS [Activity_Icon_Dimension_ID]
    , a.[Activity_Flag_Dimension_ID]
	, a.[Activity_Priority_Dimension_ID]
	, CASE WHEN a.Activity_ItemAttachmentCount > 0 THEN CAST('attachment' AS NVARCHAR(50))
           ELSE NULL END AS [HasAttachmentsImageName]
    , a.[Activity_Private_Dimension_ID]
	, a.[Activity_Subject]
    , a.[Activity_DateStart]
    , a.[Activity_DateEnd]
    , a.[Activity_AssignedTo_Personnel_ID]
    , a.[Activity_AssignedTo_Team_ID]
    , a.[Activity_RecycleBin]    
	, a.[Activity_Status_Dimension_ID]
{3}",
                    Constants.Activities.Dimensions.EmailIconInbox.Id, Constants.Activities.Dimensions.EmailIconInboxRead.Id,
                    Constants.Activities.Dimensions.EmailIconInboxUnread.Id, SelectSqlExpression),
                FromSQLSection = string.Format(@"
FROM [dbo].[terpActivities] a
LEFT JOIN [dbo].[tbw2ItemsReads] ir ON 
    ir.[ItemRead_Item_ID] = a.[Activity_ID] AND
    ir.[ItemRead_User_ID] = {0}
{1}", DataProvider.Portal.User.ID, JoinSqlExpression),
                WhereSQLSection = @"
WHERE 
	a.[Activity_BOID] IN (" + string.Join(", ", boids) + @") AND
	a.[Activity_RecycleBin] = 0 AND
	" + ActivityLayout.LinkCondition + @" AND
	(" + whereSQLFilter + ")"
            };

            return customSql;
        }
    }
}
