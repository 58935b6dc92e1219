using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Models.Portals.Base;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Products.PriceCalculator.Purchase
{

	/// <summary>
	/// Loads purchase prices and discounts for products from database.
	/// </summary>
	public class PurchaseDataLoader : IPurchaseDataLoader
	{
		protected Portal portal;
		protected const string AccountsTable = "AccountsTable";
		protected const string CustomerPriceTable = "CustomerPriceTable";
		protected const string SpecialPriceTable = "SpecialPriceTable";
		protected const string DiscountsTable = "DiscountsTable";
		protected const string ProductVariantTable = "ProductVariantTable";

		public PurchaseDataLoader(Portal portal)
		{
			this.portal = portal;
		}

		public PurchasePriceCalculatorSource Load(PurchasePriceCalculatorParameters parameters)
		{
			// With invalid parameters no query runs and null is returned, so callers must handle
			// null.
			if (!IsParametersValid(parameters))
			{
				return null;
			}

			var sqls = GetSqlQueries(parameters);

			// Derived classes may edit or add queries here before they are executed.
			OnBeforeGetData(parameters, sqls);

			var tables = portal.GetTables(sqls);

			// The dictionary keys link each query to its table, so added queries need a key that
			// GetData reads.
			var result = GetData(tables, parameters);

			OnAfterGetData(result, tables, parameters);

			return result;
		}

		/// <summary>
		///  Checks if the given parameters are valid. The default implementation requires not empty Product, ProductVariant and Currency parameters.
		/// </summary>
		/// <param name="parameters">Parameters to validate</param>
		/// <returns>True if parameters are valid and false if not.</returns>
		protected virtual bool IsParametersValid(PurchasePriceCalculatorParameters parameters)
		{
			// A zero id means the value was not given.
			return parameters.ProductId != 0 && parameters.ProductVariantId != 0 && parameters.CurrencyId != 0;
		}

		/// <summary>
		/// Assebmbles sql queries that will be executed. Derived classes can modify the queries.
		/// </summary>
		/// <param name="parameters">Parameters for building the sqls.</param>
		/// <returns>A dictionary with sqls under the following keys:
		///         AccountsTable (only if an account is given)
		///         CustomerPriceTable
		///         SpecialPriceTable
		///         ProductVariantTable (only if a tax code is given)
		///         and DiscountsTable.
		///     </returns>
		protected virtual Dictionary<string, string> GetSqlQueries(PurchasePriceCalculatorParameters parameters)
		{
			var sqls = new Dictionary<string, string>();

			// A date left at DateTime.MinValue means today.
			var date = BusinessProperty.GetTimeStamp(parameters.Date == DateTime.MinValue ? DateTime.Today : parameters.Date, Microsoft.VisualBasic.DateFormat.ShortDate);

			// The quantity is written with the invariant culture so that the decimal point stays
			// valid SQL in any locale. Null validity bounds are replaced by the date itself, which
			// makes an open bound always match.
			var quantityAndDateCondition =
				" Discount_Quantity <= " + parameters.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture) + "\r\nAND " + date + " BETWEEN COALESCE(Discount_ValidFrom, " + date + ") AND COALESCE(Discount_ValidUntil, " + date + ")";

			// The account query is added only for a nonzero account, which is why GetData checks
			// for its key.
			if (parameters.AccountId != 0)
			{
				sqls.Add(AccountsTable, string.Format(@"SELECT Account_Language_Dimension_ID 
FROM terpAccounts
WHERE Account_ID={0}", parameters.AccountId));
			}

			// Rows are sorted by currency and then by price, so the cheapest row for each currency
			// comes first.
			sqls.Add(CustomerPriceTable, string.Format(@"SELECT Discount_Currency_ID, Discount_Discount01 
FROM terpDiscounts 
WHERE Discount_BOID = {0} 
AND Discount_Discount01 <> 0 
AND Discount_Account_ID = {1}
AND Discount_ProductVariant_ID = {2}
AND {3}
ORDER BY Discount_Currency_ID, Discount_Discount01", Constants.Products.Objects.AccountPurchasePrice.Id, parameters.AccountId, parameters.ProductVariantId, quantityAndDateCondition));

			// Scale price rows carry five price columns, one for each price group.
			sqls.Add(SpecialPriceTable, string.Format(@"SELECT Discount_Currency_ID, 
Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05
FROM terpDiscounts 
WHERE Discount_BOID={0} 
AND Discount_ProductVariant_ID={1}
AND {2}
ORDER BY Discount_Currency_ID", Constants.Products.Objects.ProductPurchasePrice.Id, parameters.ProductVariantId, quantityAndDateCondition));

			// The tax code query is added only when a tax code is requested. GetData checks the
			// same condition.
			if (parameters.TaxCodeId != 0)
			{
				sqls.Add(ProductVariantTable, string.Format(@"SELECT ProductVariantPrize_Purchase_Taxcode_ID
FROM terpProductsVariantsPrizes 
WHERE ProductVariantPrize_ID = {0}", parameters.ProductVariantId));
			}

			// A product with no group yields 0, and the group condition is then left out entirely.
			var productGroupId = portal.Cache.GetItemID(parameters.ProductId, "[{Product_Group_Dimension_ID}]");
			// Group discounts count only when they are not tied to a sales discount group.
			var productGroupCondition = productGroupId == 0 ? "" : string.Format(@" OR (Discount_Product_Group_Dimension_ID={0} AND Discount_Account_Sales_DiscountGroup_Dimension_ID IS NULL)", productGroupId);

			// The left join keeps discounts without a caption, and their caption columns then read
			// as empty.
			var discountsSQL =
				string.Format(
					@"SELECT Discount_BOID, Discount_Type_Dimension_ID, 
Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05,
terpCaptions.* 
FROM terpDiscounts
LEFT JOIN terpCaptions ON Discount_Type_Dimension_ID=Caption_ID
WHERE Discount_BOID IN ({0}) 
AND {1} 
AND (
    Discount_ProductVariant_ID={2}
    {3}
)
", string.Join(", ", Constants.Products.Groups.PurchaseDiscounts.MemberIds.Select(x => x.ToString(System.Globalization.CultureInfo.InvariantCulture))), quantityAndDateCondition, parameters.ProductVariantId, productGroupCondition);

			sqls.Add(DiscountsTable, discountsSQL);

			return sqls;
		}

		/// <summary>
		/// Assembles a PurchasePriceCalculatorSource instance from tables returned from database. The queries are those returned from
		/// <see cref="GetSqlQueries"/> function.
		/// </summary>
		/// <param name="tables">A read only dictionary of tables loaded with the queries returned from <see cref="GetSqlQueries"/>.</param>
		/// <param name="parameters">All parameters.</param>
		/// <returns>An instance of PurchasePriceCalculatorSource.</returns>
		protected virtual PurchasePriceCalculatorSource GetData(IDictionary<string, Table> tables, PurchasePriceCalculatorParameters parameters)
		{
			var result = new PurchasePriceCalculatorSource
			{
				CurrentUserLanguageNumber = portal.User.CurrentLanguageNumber,
				LanguageNumber = portal.ConvertLanguageIdToLanguageNumber(parameters.LanguageId)
			};

			// The account table may be absent or empty, and AccountLanguageNumber then stays
			// unset.
			if (tables.ContainsKey(AccountsTable) && tables[AccountsTable].RowCount > 0)
			{
				result.AccountLanguageNumber = portal.ConvertLanguageIdToLanguageNumber(tables[AccountsTable].GetValueAsInt64(0, "Account_Language_Dimension_ID"));
			}

			// Both price tables are always queried, so these keys are always present unless
			// OnBeforeGetData removed them.
			result.Prices = LoadSupplierPrices(tables[CustomerPriceTable]);
			// Supplier prices come before scale prices in the combined sequence.
			result.Prices = result.Prices.Concat(LoadScalePrices(tables[SpecialPriceTable]));

			if (tables.ContainsKey(DiscountsTable))
			{
				result.Discounts = LoadDiscounts(tables[DiscountsTable]);
			}

			if (parameters.TaxCodeId != 0 && tables.ContainsKey(ProductVariantTable))
			{
				// Only the first row is read, since the query selects by a single variant id.
				result.ProductTaxCodeId = tables[ProductVariantTable].GetValueAsInt64(0, "ProductVariantPrize_Purchase_Taxcode_ID");
			}

			return result;
		}

		/// <summary>
		/// Loads special pricing for suppliers. Suppliers can have diferent product prices depending on their currency.
		/// </summary>
		/// <param name="t">The table consisting of special supplier prices for the product.</param>
		/// <returns>Returns a list containing PriceData instances in the order of the table rows.</returns>
		protected virtual IEnumerable<PriceData> LoadSupplierPrices(Table t)
		{
			var result = new List<PriceData>();

			// Rows are added in table order, which keeps the currency and price ordering of the
			// query.
			for (var row = 0; row < t.RowCount; row++)
			{
				result.Add(new PriceData
				{
					PriceType = PriceType.Account,
					CurrencyId = t.GetValueAsInt64(row, "Discount_Currency_ID"),
					Price = t.GetValueAsDecimal(row, "Discount_Discount01")
				});
			}

			return result;
		}

		/// <summary>
		/// Loads special pricing for a product with pricing by scale. Scale prices are provided in table as normal columns, but in PriceCalculatorSource they are provided as
		/// a list. This method converts the data format.
		/// </summary>
		/// <param name="t">The table consisting of scale prices for the product.</param>
		/// <returns>Returns a list containing PriceData instances.</returns>
		protected virtual IEnumerable<PriceData> LoadScalePrices(Table t)
		{
			var result = new List<PriceData>();

			for (var row = 0; row < t.RowCount; row++)
			{
				var currencyId = t.GetValueAsInt64(row, "Discount_Currency_ID");
				// Columns Discount01 to Discount05 map to price groups 1 to 5. Zero values are
				// skipped as unset.
				for (var groupNumber = 1; groupNumber < 6; groupNumber++)
				{
					var value = t.GetValueAsDecimal(row, string.Format("Discount_Discount0{0}", groupNumber));
					if (value != Decimal.Zero)
					{
						result.Add(new PriceData
						{
							PriceType = PriceType.Special,
							CurrencyId = currencyId,
							Price = value,
							GroupNumber = (PriceGroupNumber)groupNumber
						});
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Loads product and product group purchase discounts with their captions.
		/// </summary>
		/// <param name="t">Table with loaded discounts.</param>
		/// <returns>Returns loaded discounts.</returns>
		protected virtual IEnumerable<PurchaseDiscountData> LoadDiscounts(Table t)
		{
			var result = new List<PurchaseDiscountData>();

			for (var row = 0; row < t.RowCount; row++)
			{
				var boid = t.GetValueAsInt64(row, "Discount_BOID");
				var discountType = GetDiscountType(boid);

				// The caption key of the business object provides the type caption used as a
				// fallback text.
				var typeName = portal.ConfigurationInfo.BusinessObjectInfos[boid].CaptionKey;

				var captions = new TranslationValue();
				var typeCaptions = new TranslationValue();

				// Languages 1 to 10 are read from columns Caption_Caption01 to Caption_Caption10.
				for (var groupNumber = 1; groupNumber < 11; groupNumber++)
				{
					captions.AddTranslation(groupNumber, t.GetValueAsString(row, "Caption_Caption" + groupNumber.ToString("00")));
					typeCaptions.AddTranslation(groupNumber, portal.Translation.GetFieldCaption(typeName, groupNumber.ToString("00")));
				}

				// One entry is made for each of the five groups, including zero percents, so that
				// every group gets an entry. All entries of a row share the same caption objects.
				for (var discountNumber = 1; discountNumber < 6; discountNumber++)
				{
					var discount = t.GetValueAsDecimal(row, "Discount_Discount0" + discountNumber);

					result.Add(new PurchaseDiscountData
					{
						DiscountType = discountType,
						GroupNumber = (PriceGroupNumber)discountNumber,
						DiscountPercent = discount,
						DiscountCaption = captions,
						DiscountTypeCaption = typeCaptions,
					});
				}
			}

			return result;
		}

		/// <summary>
		/// Converts the given boid to the discount type. Supports only product purchase discount and product group purchase discount. Throws an exception if discount type is not recognized.
		/// </summary>
		protected PurchaseDiscountType GetDiscountType(long boid)
		{
			// An unknown boid throws, so the boid list used in the discount query must only
			// contain these two types.
			if (boid == Constants.Products.Objects.ProductPurchaseDiscount.Id)
				return PurchaseDiscountType.Product;

			if (boid == Constants.Products.Objects.ProductGroupPurchaseDiscount.Id)
				return PurchaseDiscountType.ProductGroup;

			throw new ArgumentException("Unsupported discount type");
		}

		/// <summary>
		/// Called before the actual sql queries are executed to allow the custom code to update the sql queries. An example of customization is where there are additional
		/// price groups that need to be handled.
		/// </summary>
		/// <param name="parameters">Input parameters.</param>
		/// <param name="sqls">Sql queries keyed by table name.</param>
		protected virtual void OnBeforeGetData(PurchasePriceCalculatorParameters parameters, Dictionary<string, string> sqls)
		{

		}

		/// <summary>
		/// Called after the tables have been retrieved from the database and the PurchasePriceCalculatorSource instance has been assembled from the data.
		/// </summary>
		protected virtual void OnAfterGetData(PurchasePriceCalculatorSource result, IDictionary<string, Table> tables, PurchasePriceCalculatorParameters parameters)
		{

		}
	}
}
