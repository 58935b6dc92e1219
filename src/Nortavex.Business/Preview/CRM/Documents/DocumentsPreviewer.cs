/*
 * Defines a grid preview of document records. It supplies a settings key, the document object
 * info, and the ID and BOID field names, and GetGridInfo builds the grid definition: columns,
 * filters, sortable fields, menu actions, a row-click action and the query from GetSQL. A single
 * click on a document name goes to OpenDocument, which opens that item and runs its default
 * action. The query selects a capped number of rows whose BOID is in the object's ID list and
 * which also meet the layout's link condition.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Web;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Previews.Models;
using Nortavex.Controls;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using Nortavex.Business;
using Nortavex.BW2Client.Extensions;
using ActionInfo = Nortavex.Previews.Models.ActionInfo;
using DisplayFormatInfo = Nortavex.Previews.Models.DisplayFormatInfo;

namespace Nortavex.Business.Preview.CRM.Documents
{
    /// <summary>
    /// Grid previewer for documents, with its behaviour set through the overridden members of
    /// GridPreviewerBase.
    /// </summary>
    internal class DocumentsPreviewer : GridPreviewerBase
    {
        /// <summary>
        /// Translation key for the caption of the creation-date filter form.
        /// </summary>
        private readonly string DateColumnFilterCaptionKey = "Due";

        /// <summary>
        /// Assigns the given widget and grid previewer to the Widget and GridPreviewer properties.
        /// </summary>
        public DocumentsPreviewer(IGridWidget widget,IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
        {
            Widget = widget;
            GridPreviewer = gridPreviewer;
        }

        /// <summary>
        /// Constant key returned for the widget's user settings.
        /// </summary>
        protected override string WidgetUserSettingsKey
        {
            get { return @"DocumentsWidgetUserSettingsKey"; }
        }

        /// <summary>
        /// Document object info; GetSQL reads its ID, or its member IDs if it is a group, and the
        /// menu actions use its Guid.
        /// </summary>
        protected override Constants.Info ObjectInfo
        {
            get 
            {
                return Constants.DocumentManagement.Objects.Document;
            }
        }

        /// <summary>
        /// Must name a column that GetSQL selects; the same literal is repeated as RowKeyFieldName
        /// and in MenuActions.
        /// </summary>
        protected override string ItemIdFieldName
        {
            get
            {
                return "Document_ID";
            }
        }

        /// <summary>
        /// Must name a selected column; MenuActions repeats this literal too.
        /// </summary>
        protected override string ItemBoidFieldName
        {
            get
            {
                return "Document_BOID";
            }
        }

        /// <summary>
        /// Each column and filter FieldName must match a column selected in GetSQL. The first four
        /// are fixed 27-pixel icon columns, and the size column is formatted with "{0:n0}", so
        /// 1234567 shows as 1,234,567 under the current culture.
        /// </summary>
        protected override ViewGridInfo GetGridInfo()
        {
            var columns = new List<ViewColumnInfo>
            {
                new ViewColumnInfo { FieldName = "Document_Type", CaptionPictureName = "table_columnheader_objecttype", CacheFormatInfo = "image", MinWidth = 27, MaxWidth = 27 },
                new ViewColumnInfo { FieldName = "Document_Flag_Dimension_ID", CaptionPictureName = "table_columnheader_flag", CacheFormatInfo = "picturename", MinWidth = 27, MaxWidth = 27 },
                new ViewColumnInfo { FieldName = "Document_Priority_Dimension_ID", CaptionPictureName = "table_columnheader_priority", CacheFormatInfo = "picturename", MinWidth = 27, MaxWidth = 27 },
                new ViewColumnInfo { FieldName = "Document_Private_Dimension_ID", CaptionPictureName = "table_columnheader_private", CacheFormatInfo = "picturename", MinWidth = 27, MaxWidth = 27 },
                new ViewColumnInfo { FieldName = "Document_Creation_Date", CaptionKey = "Document_Creation_Date"},
                new ViewColumnInfo { FieldName = "Document_Name", CaptionKey = "Name" , IsHyperLink = true},
                new ViewColumnInfo { FieldName = "Document_Subject", CaptionKey = "Subject" },
                new ViewColumnInfo { FieldName = "Document_Size", CaptionKey = "*_Size", DisplayFormat = new DisplayFormatInfo { FormatTypeName = "Numeric", FormatString = "{0:n0}" } },
                new ViewColumnInfo { FieldName = "Document_Lock_User_ID", CaptionKey = "Document_Lock_User_ID", CacheFormatInfo = "Medium"},
                new ViewColumnInfo { FieldName = "Document_Personnel_ID", CaptionKey = "Owner", CacheFormatInfo = "Medium"},
                new ViewColumnInfo { FieldName = "Document_Version", CaptionKey = "Document_Version"},


            };

            // One filter each for the type, priority, flag, security and creation-date columns;
            // the dictionary filters take their values from the business object with the given
            // Guid.
            var filters = new List<ViewGridColumnFilterInfo>();
            filters.Add(new ViewGridColumnFileTypeFilterInfo
            {
                FieldName = "Document_Type",
                FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("Document_Type_Icon")
            });

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "Document_Priority_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Priority.Guid
            });

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "Document_Flag_Dimension_ID",
                BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
            });

            filters.Add(new ViewGridColumnDictionaryFilterInfo
            {
                FieldName = "Document_Private_Dimension_ID",
                BusinessObjectGuid = Constants.DocumentManagement.Objects.DocumentSecurity.Guid
            });
            // The creation-date filter ignores the time part, and its caption is translated from
            // DateColumnFilterCaptionKey.
            filters.Add(new ViewGridColumnDateFilterInfo
            {
                FieldName = "Document_Creation_Date",
                WithTime = false,
                FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateColumnFilterCaptionKey),
                Options = DateFilterOptions.Interval | DateFilterOptions.Interval | DateFilterOptions.Interval,
            });
            // The key and menu field names are literals, not the overridden properties, so
            // renaming a field means changing both places.
            return new ViewGridInfo
            {
                SQL = GetSQL(),
                Columns = columns,
                RowKeyFieldName = "Document_ID",
                IsMultiSelection = true,
                MenuActions = new MenuActionsInfo { ItemBoidFieldName = "Document_BOID", ItemIdFieldName = "Document_ID", ItemTypeGuid = ObjectInfo.Guid },
                Actions = new List<ActionInfo>
                {
                    new OpenItemActionInfo
                    {
                        // A single click on a Document_Name cell, which is the hyperlink column,
                        // passes that row's Document_ID to OpenDocument.
                        EventName = "RowCellClickAction",
                        EventFieldName = "Document_Name",
                        Clicks = 1,
                        OpenItemIdFieldName = "Document_ID",
                        CustomAction = (id, i) => OpenDocument(id, i)
                    }
                },
                Filters = filters,
                SortableFieldNames = new List<string>{ "Document_Name", "Document_Subject", "Document_Size", "Document_Creation_Date" }
            };
        }

        /// <summary>
        /// Opens the item by ID and runs its default action. A LocalizableException is shown on the
        /// item as an information message from its translation key, other exceptions propagate, and
        /// the using block disposes the item either way.
        /// </summary>
        private void OpenDocument(long id, IInteractive i)
        {
            using (var bi = DataProvider.Portal.OpenItem(id, BusinessItem.OpenStyle.Normal, null))
            {
                try
                {
                    bi.InvokeDefaultAction();
                }
                catch (LocalizableException ex)
                {
                    bi.ShowInformation(ex.LocalizableMessage.TranslationKey);
                }
            }
        }

        private CustomSQLInfo GetSQL()
        {
            // A group contributes all its member IDs and any other object only its own ID, so a
            // group with members 3 and 7 yields "Document_BOID IN (3, 7)".
            var ids = ObjectInfo is Constants.BusinessObjectGroupInfo
                ? ((Constants.BusinessObjectGroupInfo)ObjectInfo).MemberIds
                : new[] { ObjectInfo.Id };

            // Rows are capped by the @TopItemCount parameter. The ID list and Layout.LinkCondition
            // are inserted into the WHERE clause as text.
            return new CustomSQLInfo
            {
                SelectSQLSection = $@"
SELECT TOP (@TopItemCount)
      [Document_ID]
    , [Document_BOID]
    , [Document_Priority_Dimension_ID]
    , [Document_Flag_Dimension_ID]
    , [Document_Type]
    , [Document_Private_Dimension_ID]
    , [Document_Creation_Date]
    , [Document_Subject]
    , [Document_Name]
    , [Document_Size]
    , [Document_Lock_User_ID]
    , [Document_Personnel_ID]
    , [Document_Version]",
                FromSQLSection = $@"
FROM dbo.terpDocuments",
                WhereSQLSection = $@"
WHERE 
	Document_BOID IN ({string.Join(", ", ids)})
	AND {Layout.LinkCondition}"
            };
        }
    }
}
