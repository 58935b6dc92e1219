/*
 * Describes the time-records grid on its own rather than through the project hooks. It sets up
 * columns, filters and click actions for rows of the Service business object, plus SQL from
 * terpServices limited to that object's BOIDs. GetGridInfo builds all lists inline and calls
 * GetSQL while assembling the result. Unlike the project previewers, it refers to the id and BOID
 * fields through the ItemIdFieldName and ItemBoidFieldName properties, so changing those updates
 * the row key and menu identity together. GetSQL is virtual, but any replacement must still select
 * every column the grid names.
 */
using System.Collections.Generic;

using Nortavex.BW2Client.Extensions;

using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Preview.CustomerService
{
	public class TimeRecordsPreviewer : GridPreviewerBase
	{
		/// <summary>
		/// Translation key for the date filter caption. The date column itself uses a different
		/// caption key, Date.
		/// </summary>
		private readonly string DateColumnFilterCaptionKey = "Due";

		public TimeRecordsPreviewer(Controls.Preview.Activity.IGridWidget widget,
			Previews.Previewer.ListOfItems.Grid.IGridPreviewer gridPreviewer, Previews.Previewer.ITemplatePreviewer templatePreviewer)
		{
			Widget = widget;
			GridPreviewer = gridPreviewer;
		}

		protected override string WidgetUserSettingsKey => "TimeRecordsWidgetUserSettingsKey";

		protected override string ItemIdFieldName => "Service_ID";

		protected override string ItemBoidFieldName => "Service_BOID";

		protected override Constants.Info ObjectInfo => Constants.CustomerServices.Objects.Service;

		/// <summary>
		/// List order is column order. The three quantity columns, captioned as actual, accounted
		/// and clearable hours, use n2, so 7.5 shows as 7.50.
		/// </summary>
		protected override Previews.Models.ViewGridInfo GetGridInfo()
		{
			var columns = new List<Previews.Models.ViewColumnInfo>
			{
				new Previews.Models.ViewColumnInfo
				{
					// Picture-header columns fixed at width 27, as in the project grids.
					FieldName = "Service_Priority_Dimension_ID",
					CaptionPictureName = "table_columnheader_priority",
					CacheFormatInfo = "picturename",
					MinWidth = 27,
					MaxWidth = 27
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Flag_Dimension_ID",
					CaptionPictureName = "table_columnheader_flag",
					CacheFormatInfo = "picturename",
					MinWidth = 27,
					MaxWidth = 27
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_DateStart",
					CaptionKey = "Date"
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Personnel_ID",
					CaptionKey = "*Personnel_ID",
					CacheFormatInfo = "Medium",
					IsHyperLink = true
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Product_ID",
					CaptionKey = "*Product_ID",
					CacheFormatInfo = "Medium",
					IsHyperLink = true
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Quantity",
					CaptionKey = "ActualHours",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatTypeName = "Numeric",
						FormatString = "n2"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Accounted_Quantity",
					CaptionKey = "AccountedHours",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatTypeName = "Numeric",
						FormatString = "n2"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Clearable_Quantity",
					CaptionKey = "ClearableHours",
					DisplayFormat = new Previews.Models.DisplayFormatInfo
					{
						FormatTypeName = "Numeric",
						FormatString = "n2"
					}
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Status_Dimension_ID",
					CaptionKey = "*_Status_Dimension_ID",
					CacheFormatInfo = "Medium"
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Remarks",
					CaptionKey = "Remarks"
				},
				new Previews.Models.ViewColumnInfo
				{
					FieldName = "Service_Visa_Personnel_ID",
					CaptionKey = "Service_Visa_Personnel_ID",
					CacheFormatInfo = "Medium"
				}
			};

			// Фильтры 
			var filters = new List<Previews.Models.ViewGridColumnFilterInfo>
			{
				new Previews.Models.ViewGridColumnDictionaryFilterInfo
				{
					// In the date filter's Options mask, default of an enum is zero and & binds
					// tighter than |. So default & ~default yields 0, and the trailing default
					// terms add nothing; the whole expression equals Interval | Today. WithTime
					// false keeps the filter to whole dates.
					FieldName = "Service_Priority_Dimension_ID",
					BusinessObjectGuid = Constants.Common.Objects.Priority.Guid,
				},
				new Previews.Models.ViewGridColumnDictionaryFilterInfo
				{
					FieldName = "Service_Flag_Dimension_ID",
					BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
				},
				new Previews.Models.ViewGridColumnDateFilterInfo
				{
					FieldName = "Service_DateStart",
					WithTime = false,
					FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText(DateColumnFilterCaptionKey),
					Options = default(Controls.ListOfItems.Grid.DateFilterOptions) &
					          ~default(Controls.ListOfItems.Grid.DateFilterOptions) | // Снимаем все галки
					          Controls.ListOfItems.Grid.DateFilterOptions.Interval | // Оставляем только нужные
					          Controls.ListOfItems.Grid.DateFilterOptions.Today |
					          default(Controls.ListOfItems.Grid.DateFilterOptions) |
					          default(Controls.ListOfItems.Grid.DateFilterOptions)
				},
			};

			// Row key, menu id and BOID field all come from the overridden properties. Sorting is
			// allowed only on priority, flag and start date.
			return new Previews.Models.ViewGridInfo
			{
				SQL = GetSQL(),
				Columns = columns,
				RowKeyFieldName = ItemIdFieldName,
				IsMultiSelection = true,
				// Необходимо указать информацию, чтобы определить объект в контекстном меню
				MenuActions = new Previews.Models.MenuActionsInfo
				{
					// Без этого данные в таблице будут обновлены, но контекстные меню будут содержать данные, которые были получены при первой загрузке виджета
					ItemBoidFieldName = ItemBoidFieldName,
					ItemIdFieldName = ItemIdFieldName,
					ItemTypeGuid = ObjectInfo.Guid
				},
				Actions = new List<Previews.Models.ActionInfo>
				{
					new Previews.Models.OpenItemActionInfo
					{
						// Each action fires on one click in its EventFieldName cell and opens the
						// id read from OpenItemIdFieldName. For the product cell, that field is
						// ItemIdFieldName, which is Service_ID.
						EventName = "RowCellClickAction",
						EventFieldName = "Service_Personnel_ID",
						Clicks = 1,
						OpenItemIdFieldName = "Service_Personnel_ID"
					},
					new Previews.Models.OpenItemActionInfo
					{
						EventName = "RowCellClickAction",
						EventFieldName = "Service_Product_ID",
						Clicks = 1,
						OpenItemIdFieldName = ItemIdFieldName
					},
					new Previews.Models.OpenItemActionInfo
					{
						EventName = "RowCellClickAction",
						EventFieldName = "Service_Visa_Personnel_ID",
						Clicks = 1,
						OpenItemIdFieldName = "Service_Visa_Personnel_ID"
					},
				},
				Filters = filters,
				// Столбцы, по которым разрешена сортировка
				SortableFieldNames = new List<string>
				{
					"Service_Priority_Dimension_ID",
					"Service_Flag_Dimension_ID",
					"Service_DateStart",
				}
			};
		}

		/// <summary>
		/// Produces the three SQL sections that GetGridInfo stores. Every column the grid shows or
		/// filters on appears in this SELECT, so adding a column means adding it here as well.
		/// </summary>
		protected virtual Previews.Models.CustomSQLInfo GetSQL()
		{
			// A group info yields its member ids, and any other info yields a one-element array
			// with its Id. The ids are joined with ", " into the IN list.
			var staffId = (ObjectInfo is Constants.BusinessObjectGroupInfo
				? (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds
				: new[] {ObjectInfo.Id});

			// Layout.LinkCondition is inserted as raw text after AND, so it has to be a complete
			// boolean SQL expression. TOP (@TopItemCount) caps the row count by a query parameter
			// rather than a value built into the string.
			return new Previews.Models.CustomSQLInfo
			{
				SelectSQLSection = $@"
SELECT TOP (@TopItemCount)
      [Service_ID]
    , [Service_BOID]
    , [Service_Priority_Dimension_ID]
    , [Service_Flag_Dimension_ID]
    , [Service_DateStart]
    , [Service_Personnel_ID]
    , [Service_Product_ID]
    , [Service_Quantity]
    , [Service_Accounted_Quantity]
    , [Service_Clearable_Quantity]
    , [Service_Visa_Personnel_ID]
    , [Service_Remarks]
    , [Service_Status_Dimension_ID]",
				FromSQLSection = @"
FROM dbo.terpServices",
				WhereSQLSection = $@"
WHERE 
	Service_BOID IN ({string.Join(", ", staffId)})
	AND {Layout.LinkCondition}"
			};
		}
	}
}
