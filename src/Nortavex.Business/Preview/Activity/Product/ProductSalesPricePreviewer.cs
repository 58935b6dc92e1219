/*
 * Binds the shared discount grid to the sales prices and discounts group and adds a discount-group
 * column and a matching dictionary filter to the base grid.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer.ListOfItems.Grid;

namespace Nortavex.Business.Preview.Activity.Product
{
	public class ProductSalesPricePreviewer : ProductPricePreviewer
	{
		public ProductSalesPricePreviewer(IGridWidget widget, IGridPreviewer gridPreviewer)
			: base(widget, gridPreviewer)
		{
		}

		protected override string WidgetUserSettingsKey { get { return "ProductSalesPriceWidgetUserSettingsKey"; } }

		protected override Constants.Info ObjectInfo { get { return Constants.Products.Groups.SalesPricesAndDiscounts; } }

		protected override ViewGridInfo GetGridInfo()
		{
			// The base grid is built first, and the new column and filter are appended at the end
			// of its lists. The base SQL already selects this field, so the query itself needs no
			// change.
			var viewGridInfo = base.GetGridInfo();
			viewGridInfo.Columns.Add(new ViewColumnInfo
			{
				FieldName = "Discount_Account_Sales_DiscountGroup_Dimension_ID",
				CaptionKey = "Discount_Account_Sales_DiscountGroup_Dimension_ID",
				CacheFormatInfo = "Long"
			});
			viewGridInfo.Filters.Add(new ViewGridColumnDictionaryFilterInfo
			{
				FieldName = "Discount_Account_Sales_DiscountGroup_Dimension_ID",
				BusinessObjectGuid = Constants.Accounts.Objects.DiscountGroup.Guid
			});
			return viewGridInfo;
		}
	}
}
