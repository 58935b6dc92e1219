/*
 * Binds the shared discount grid to the purchase prices group under its own settings key, keeping
 * the base columns, filters and query unchanged.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Previewer.ListOfItems.Grid;

namespace Nortavex.Business.Preview.Activity.Product
{
	public class ProductPurchasePricePreviewer : ProductPricePreviewer
	{
		public ProductPurchasePricePreviewer(IGridWidget widget, IGridPreviewer gridPreviewer)
			: base(widget, gridPreviewer)
		{
		}

		protected override string WidgetUserSettingsKey { get { return "ProductPurchasePriceWidgetUserSettingsKey"; } }

		protected override Constants.Info ObjectInfo { get { return Constants.Purchase.Groups.PurchasePrices; } }
	}
}
