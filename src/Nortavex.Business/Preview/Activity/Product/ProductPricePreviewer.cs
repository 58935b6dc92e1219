using System.Collections.Generic;
using System.Threading.Tasks;

using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.Business.FinancialMessages;
using Nortavex.BW2Client.Extensions;
using Nortavex.Previews;
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer.ListOfItems.Grid;

namespace Nortavex.Business.Preview.Activity.Product
{
	/// <summary>
	/// Abstract grid preview over rows of dbo.terpDiscounts. It builds the grid's columns, filters,
	/// click actions and SQL. Subclasses only have to supply ObjectInfo and a settings key, and may
	/// extend the grid. Lifecycle calls are forwarded to the injected grid previewer.
	/// </summary>
	public abstract class ProductPricePreviewer : GridPreviewerBase
	{
		/// <summary>
		/// Stores both dependencies in inherited members and does not check them for null.
		/// </summary>
		public ProductPricePreviewer(IGridWidget widget, IGridPreviewer gridPreviewer)
		{
			Widget = widget;
			GridPreviewer = gridPreviewer;
		}

		/// <summary>
		/// The same name is used as the menu-action id field and as the grid's row key, so it must
		/// stay in the SELECT list.
		/// </summary>
		protected override string ItemIdFieldName
		{
			get { return "Discount_ID"; }
		}
		protected override string ItemBoidFieldName
		{
			get { return "Discount_BOID"; }
		}

		/// <summary>
		/// Closes the grid previewer before the base. OnSaveLayout below uses the opposite order.
		/// </summary>
		public override void OnClose()
		{
			GridPreviewer.OnClose();
			base.OnClose();
		}
		public override void OnSaveLayout()
		{
			base.OnSaveLayout();
			GridPreviewer.OnSaveLayout();
		}
		/// <summary>
		/// The base refresh completes before the grid previewer refreshes; the two are not run
		/// concurrently.
		/// </summary>
		public override async Task Refresh(bool isUpdated)
		{
			await base.Refresh(isUpdated);
			await GridPreviewer.Refresh(isUpdated);
		}

		/// <summary>
		/// Builds a new ViewGridInfo on each call, so subclasses can add columns and filters to the
		/// returned lists without affecting other calls.
		/// </summary>
		protected override ViewGridInfo GetGridInfo()
		{
			var columns = new List<ViewColumnInfo>()
			{
				//PICTURES
				#region PICTURES
				new ViewColumnInfo
				{
					// Discount_BOID appears twice: here as a fixed 27-pixel picture column, and
					// below as a hyperlinked text column. The click action on this field opens the
					// discount row itself.
					FieldName="Discount_BOID",
					CaptionPictureName="table_columnheader_objecttype",
					CacheFormatInfo="picturename",
					MinWidth=27
					,MaxWidth=27
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Priority_Dimension_ID",
					CaptionPictureName="table_columnheader_priority",
					CacheFormatInfo="picturename",
					MinWidth=27
					,MaxWidth=27
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Flag_Dimension_ID",
					CaptionPictureName="table_columnheader_flag",
					CacheFormatInfo="picturename",
					MinWidth=27
					,MaxWidth=27
				},
				#endregion PICTURES

			//EXTRA COLUMS
				#region EXTRA COLUMS
				new ViewColumnInfo{FieldName="Discount_BOID",CaptionKey="Discount_BOID",CacheFormatInfo="Medium",IsHyperLink=true},
				new ViewColumnInfo{FieldName="Discount_Product_Group_Dimension_ID", CaptionKey = "Discount_Product_Group_Dimension_ID", CacheFormatInfo = "Long" },
				new ViewColumnInfo
				{
					FieldName="Discount_Product_ID",
					CaptionKey = "Discount_Product_ID",
					CacheFormatInfo = "Long",
					FontStyleName="Underline",
					IsHyperLink=true
				},
				new ViewColumnInfo
				{
					FieldName="Discount_ProductVariant_ID",
					CaptionKey = "Discount_ProductVariant_ID" ,
					CacheFormatInfo = "Long",
					FontStyleName="Underline",
					IsHyperLink=true
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Account_ID",
					CaptionKey = "Discount_Account_ID",
					CacheFormatInfo = "Long" ,
					FontStyleName="Underline",
					IsHyperLink=true
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Quantity",
					CaptionKey = "Discount_Quantity" ,
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Discount01",
					CaptionKey = "PrizeDiscount_01",
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Discount02",
					CaptionKey = "PrizeDiscount_02",
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Discount03",
					CaptionKey = "PrizeDiscount_03",
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Discount04",
					CaptionKey = "PrizeDiscount_04",
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo
				{
					FieldName="Discount_Discount05",
					CaptionKey = "PrizeDiscount_05" ,
					DisplayFormat=new DisplayFormatInfo{FormatTypeName="Numeric" ,FormatString="n2"} ,
				},
				new ViewColumnInfo{FieldName="Discount_Currency_ID",CaptionKey="Discount_Currency_ID",CacheFormatInfo="Short" },
				new ViewColumnInfo{FieldName="Discount_ValidFrom", CaptionKey = "Discount_ValidFrom" },
				new ViewColumnInfo{FieldName="Discount_ValidUntil", CaptionKey = "Discount_ValidUntil" },
				new ViewColumnInfo{FieldName="Discount_Type_Dimension_ID",CaptionKey="Discount_Type_Dimension_ID",CacheFormatInfo="Medium"}
				#endregion EXTRA COLUMS
			};

			// Sets up dictionary filters for flag, priority and product group, date-only filters
			// for both validity dates, and a browse filter for the account.
			var filters = new List<ViewGridColumnFilterInfo>();
			filters.Add(new ViewGridColumnDictionaryFilterInfo
			{
				FieldName = "Discount_Flag_Dimension_ID",
				BusinessObjectGuid = Constants.Common.Objects.Flag.Guid
			});
			filters.Add(new ViewGridColumnDictionaryFilterInfo
			{
				FieldName = "Discount_Priority_Dimension_ID",
				BusinessObjectGuid = Constants.Common.Objects.Priority.Guid
			});
			filters.Add(new ViewGridColumnDateFilterInfo
			{
				FieldName = "Discount_ValidFrom",
				WithTime = false,
				FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("*_ValidFrom")
			});
			filters.Add(new ViewGridColumnDateFilterInfo
			{
				FieldName = "Discount_ValidUntil",
				WithTime = false,
				FilterFormCaption = DataProvider.Portal.Translation.GetTranslationText("*_ValidUntil")
			});
			filters.Add(new ViewGridColumnDictionaryFilterInfo
			{
				FieldName = "Discount_Product_Group_Dimension_ID",
				BusinessObjectGuid = Constants.Products.Objects.ProductGroup.Guid
			});
			filters.AddRange(new ViewGridColumnFilterInfo[]
			{
				new ViewGridColumnBrowseFilterInfo
				{
					FieldName="Discount_Account_ID",
					BusinessObjectGuid= Constants.Accounts.Objects.Account.Guid
				}
			});

			// Every grid column must be selected in GetSQL. Multi-selection lets the menu actions
			// receive several ids and boids at once, typed by ObjectInfo.Guid.
			return new ViewGridInfo
			{
				SQL = GetSQL(),
				Columns = columns,
				RowKeyFieldName = "Discount_ID",
				IsMultiSelection = true,
				MenuActions = new MenuActionsInfo
				{
					ItemBoidFieldName= ItemBoidFieldName,
					ItemIdFieldName=ItemIdFieldName,
					ItemTypeGuid=ObjectInfo.Guid
				},
				Actions = new List<ActionInfo>
				{
					new OpenItemActionInfo
					{
						// A single click on the cell of EventFieldName opens the item whose id is
						// read from OpenItemIdFieldName in the same row. For product, variant and
						// account, the clicked field and the opened id are the same column.
						EventName="RowCellClickAction",
						EventFieldName="Discount_BOID",
						Clicks=1,
						OpenItemIdFieldName="Discount_ID",
					},
					new OpenItemActionInfo
					{
						EventName="RowCellClickAction",
						EventFieldName="Discount_Product_ID",
						Clicks=1,
						OpenItemIdFieldName="Discount_Product_ID",
					},
					new OpenItemActionInfo
					{
						EventName="RowCellClickAction",
						EventFieldName="Discount_ProductVariant_ID",
						Clicks=1,
						OpenItemIdFieldName="Discount_ProductVariant_ID",
					},
					new OpenItemActionInfo
					{
						EventName="RowCellClickAction",
						EventFieldName="Discount_Account_ID",
						Clicks=1,
						OpenItemIdFieldName="Discount_Account_ID",
					}
				}
				,
				Filters = filters,
				SortableFieldNames = new List<string> { "Discount_ValidFrom", "Discount_ValidUntil" }
			};
		}


		/// <summary>
		/// Builds the query for the subclass's object. A group contributes all of its member ids
		/// and a single object contributes its own id. For example, members 10 and 11 give
		/// "Discount_BOID IN (10, 11)".
		/// </summary>
		private CustomSQLInfo GetSQL()
		{
			IEnumerable<long> memberIds;
			// The type test must come first, because only a group info exposes MemberIds.
			if (ObjectInfo is Constants.BusinessObjectGroupInfo)
				memberIds = (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds;
			else
				memberIds = (new long[] { ObjectInfo.Id });

			// The SELECT also returns Discount_Account_Sales_DiscountGroup_Dimension_ID, which
			// only the sales subclass shows as a column. @TopItemCount is a parameter that is not
			// assigned in this method. The ids are joined into the text as numbers, and
			// Layout.LinkCondition is appended with AND.
			return new CustomSQLInfo
			{
				SelectSQLSection = @"
SELECT TOP (@TopItemCount)
	  Discount_ID
    , Discount_BOID
	, Discount_Priority_Dimension_ID
    , Discount_Flag_Dimension_ID
	, Discount_Product_Group_Dimension_ID
    , Discount_Product_ID
    , Discount_ProductVariant_ID
    , Discount_Account_Sales_DiscountGroup_Dimension_ID
    , Discount_Account_ID
	, Discount_Quantity
	, Discount_Discount01
	, Discount_Discount02
	, Discount_Discount03
	, Discount_Discount04
	, Discount_Discount05
	, Discount_Currency_ID
	, Discount_ValidFrom
	, Discount_ValidUntil
	, Discount_Type_Dimension_ID",
				FromSQLSection = @"
FROM dbo.terpDiscounts",
				WhereSQLSection = @"
WHERE 
	Discount_BOID IN (" + string.Join(", ", memberIds) + @")
	AND " + Layout.LinkCondition
			};
		}
	}
}
