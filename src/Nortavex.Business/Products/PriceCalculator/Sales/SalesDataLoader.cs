/*
 * Loads everything the sales price calculation needs for one product variant. It builds a
 * dictionary of named SQL queries, runs them all through one portal call and maps the returned
 * tables into a SalesPriceCalculatorSource. The table-name constants are the keys shared by the
 * query builder and the mapping step, so a query added or renamed in one must match the other. Two
 * virtual hooks bracket the fetch: one can change the queries before they run, the other can
 * adjust the source afterwards. Invalid parameters produce null instead of a source.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Models.Portals.Base;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Products;

namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    public class SalesDataLoader : ISalesDataLoader
    {
        /// <summary>
        /// Used for querying, for the item cache that turns dimension IDs into group IDs and
        /// numbers, for language conversion and for captions.
        /// </summary>
        protected Portal portal;

        /// <summary>
        /// These names are dictionary keys, not database table names; each one links a query in
        /// GetSqlQueries to its result table in GetData.
        /// </summary>
        protected const string AccountsTable = "AccountsTable";
        protected const string CustomerPriceTable = "CustomerPriceTable";
        protected const string SpecialPriceTable = "SpecialPriceTable";
        protected const string DiscountsTable = "DiscountsTable";
        protected const string ProductVariantTable = "ProductVariantTable";

        public SalesDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        public SalesPriceCalculatorSource Load(SalesPriceCalculatorParameters parameters)
        {
            if (!IsParametersValid(parameters))
            {
                return null;
            }

            var sqls = GetSqlQueries(parameters);
            // Runs before the fetch and receives the live dictionary, so an override can add,
            // replace or remove queries.
            OnBeforeGetData(parameters, sqls);

            var tables = portal.GetTables(sqls);
            var source = GetData(tables, parameters);
            OnAfterGetData(source, tables, parameters);

            return source;
        }

        /// <summary>
        /// The product, the variant and the currency are required. The account and the tax code may
        /// be zero, and their queries are then left out or narrowed.
        /// </summary>
        protected virtual bool IsParametersValid(SalesPriceCalculatorParameters parameters)
        {
            return parameters.ProductId != 0 && parameters.ProductVariantId != 0 && parameters.CurrencyId != 0;
        }

        protected virtual Dictionary<string, string> GetSqlQueries(SalesPriceCalculatorParameters parameters)
        {
            var result = new Dictionary<string, string>();

            // An unset date (DateTime.MinValue) is replaced by today, so date validity is always
            // checked against a real day.
            var sqlDate = BusinessProperty.GetTimeStamp(parameters.Date == DateTime.MinValue ? DateTime.Today : parameters.Date, Microsoft.VisualBasic.DateFormat.ShortDate);

            // Shared filter for all discount rows. A row qualifies if its minimum quantity is at
            // most the requested quantity, and a missing ValidFrom or ValidUntil is replaced by
            // the date itself, which makes that bound always true. The quantity is formatted with
            // the invariant culture so the SQL text does not depend on the thread culture.
            var condition = " Discount_Quantity <= " + parameters.Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            + "\r\nAND " + sqlDate + " BETWEEN COALESCE(Discount_ValidFrom, " + sqlDate + ") AND COALESCE(Discount_ValidUntil, " + sqlDate + ")";

            // The account query is added only for a nonzero account; GetData therefore checks for
            // this key before reading it.
            if (parameters.AccountId != 0)
            {
                result.Add(AccountsTable, $@"SELECT Account_Sales_PrizeGroup_Dimension_ID, Account_Sales_DiscountGroup_Dimension_ID, Account_Language_Dimension_ID 
FROM terpAccounts
WHERE Account_ID={parameters.AccountId}");
            }

            // Always added, even for account 0, where it matches only rows whose
            // Discount_Account_ID is 0. Zero prices are filtered out in SQL.
            result.Add(CustomerPriceTable, $@"SELECT Discount_Currency_ID, Discount_Discount01 
FROM terpDiscounts 
WHERE Discount_BOID = {Objects.AccountSalesPrice.Id} 
AND Discount_Discount01 <> 0 
AND Discount_Account_ID = {parameters.AccountId}
AND Discount_ProductVariant_ID = {parameters.ProductVariantId}
AND {condition}
ORDER BY Discount_Currency_ID, Discount_Discount01");

            // Special (scale) prices sit in five price columns per row, one per price group;
            // LoadScalePrices splits them out.
            result.Add(SpecialPriceTable, $@"SELECT Discount_Currency_ID, 
Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05
FROM terpDiscounts 
WHERE Discount_BOID={Objects.ProductSalesPrice.Id} 
AND Discount_ProductVariant_ID={parameters.ProductVariantId}
AND {condition}
ORDER BY Discount_Currency_ID");

            // The variant's sales tax code is fetched only when a tax code is requested.
            if (parameters.TaxCodeId != 0)
            {
                result.Add(ProductVariantTable, $@"SELECT ProductVariantPrize_Sales_Taxcode_ID
FROM terpProductsVariantsPrizes 
WHERE ProductVariantPrize_ID = {parameters.ProductVariantId}");
            }

            // The product's group dimension comes from the portal cache, not from SQL. The result
            // feeds the OR part of the discount query's variant filter.
            var groupId = portal.Cache.GetItemID(parameters.ProductId, "[{Product_Group_Dimension_ID}]");
            var groupCondition = GetProductAndDiscountGroupCondition(groupId, parameters.AccountId);

            // Fetches all sales-discount business objects matching the quantity and date filter.
            // The match is either on this exact variant or through the group condition, with the
            // caption row joined for the discount type's display texts.
            var sql = $@"SELECT Discount_BOID, Discount_Type_Dimension_ID, Discount_Account_Sales_DiscountGroup_Dimension_ID,
Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05,
terpCaptions.* 
FROM terpDiscounts
LEFT JOIN terpCaptions ON Discount_Type_Dimension_ID=Caption_ID
WHERE Discount_BOID IN ({string.Join(", ", Groups.SalesDiscounts.MemberIds)}) 
AND {condition} 
AND (
    Discount_ProductVariant_ID={parameters.ProductVariantId}
    {groupCondition}
)
";
            result.Add(DiscountsTable, sql);

            return result;
        }

        /// <summary>
        /// Builds the OR fragment appended after the variant match. With both IDs zero it is empty,
        /// so only variant-specific discounts match. With only account 5 it yields rows in that
        /// account's discount group that have no product group. With only product group 7 it yields
        /// rows for group 7 that have no customer discount group. With both, it matches the
        /// account's discount group with this or no product group, or no discount group with this
        /// product group.
        /// </summary>
        protected string GetProductAndDiscountGroupCondition(long productGroupId, long accountId)
        {
            var condProductGroup = productGroupId != 0 ? $" Discount_Product_Group_Dimension_ID={productGroupId}" : "Discount_Product_Group_Dimension_ID IS NULL";
            var condAccountSalesDiscountGroup = accountId != 0 ? $@"EXISTS (SELECT 1 
FROM terpAccounts
WHERE Account_ID = {accountId}
AND Account_Sales_DiscountGroup_Dimension_ID = Discount_Account_Sales_DiscountGroup_Dimension_ID)" : "Discount_Account_Sales_DiscountGroup_Dimension_ID IS NULL ";

            if (accountId == 0 && productGroupId == 0)
            {
                return string.Empty;
            }

            if (accountId != 0 && productGroupId != 0)
            {
                return " OR (" + condAccountSalesDiscountGroup + " AND (" + condProductGroup + " OR Discount_Product_Group_Dimension_ID IS NULL))\r\n" +
                       "OR (Discount_Account_Sales_DiscountGroup_Dimension_ID IS NULL AND " + condProductGroup + ")";
            }

            return " OR (" + condAccountSalesDiscountGroup + " AND " + condProductGroup + ")";
        }

        /// <summary>
        /// CustomerPriceTable and SpecialPriceTable are always queried by GetSqlQueries, so they
        /// are read without a key check. AccountsTable and ProductVariantTable are optional and are
        /// checked first. Price group numbers are read as integers from the cached short text of
        /// the group item.
        /// </summary>
        protected virtual SalesPriceCalculatorSource GetData(IDictionary<string, Table> tables, SalesPriceCalculatorParameters parameters)
        {
            var result = new SalesPriceCalculatorSource
            {
                CurrentUserLanguageNumber = portal.User.CurrentLanguageNumber,
                LanguageNumber = portal.ConvertLanguageIdToLanguageNumber(parameters.LanguageId),
                PriceGroupNumber = (PriceGroupNumber)(parameters.PriceGroupId != 0 ? Convert.ToInt32(portal.Cache.GetItemTextShort(parameters.PriceGroupId)) : 0)
            };

            // Only row 0 is used, since the account query selects by a single Account_ID.
            if (tables.ContainsKey(AccountsTable) && tables[AccountsTable].RowCount > 0)
            {
                result.AccountLanguageNumber = portal.ConvertLanguageIdToLanguageNumber(tables[AccountsTable].GetValueAsInt64(0, "Account_Language_Dimension_ID"));

                var priceGroupId = tables[AccountsTable].GetValueAsInt64(0, "Account_Sales_PrizeGroup_Dimension_ID");
                // A zero dimension ID leaves AccountPriceGroupNumber and CustomerDiscountGroupId
                // at their defaults rather than looking up the cache.
                if (priceGroupId != 0)
                {
                    result.AccountPriceGroupNumber = (PriceGroupNumber)Convert.ToInt32(portal.Cache.GetItemTextShort(priceGroupId));
                }

                var discountGroupId = tables[AccountsTable].GetValueAsInt64(0, "Account_Sales_DiscountGroup_Dimension_ID");
                if (discountGroupId != 0)
                {
                    result.CustomerDiscountGroupId = discountGroupId;
                }
            }

            // Customer (Account-type) prices come first and scale (Special-type) prices follow
            // them in one sequence; the rules tell them apart by PriceType.
            result.Prices = LoadCustomerPrices(tables[CustomerPriceTable]);
            result.Prices = Enumerable.Concat(result.Prices, LoadScalePrices(tables[SpecialPriceTable]));

            if (tables.ContainsKey(DiscountsTable))
            {
                result.Discounts = LoadDiscounts(tables[DiscountsTable]);
            }

            if (parameters.TaxCodeId != 0 && tables.ContainsKey(ProductVariantTable))
            {
                result.ProductTaxCodeId = tables[ProductVariantTable].GetValueAsInt64(0, "ProductVariantPrize_Sales_Taxcode_ID");
            }

            return result;
        }

        /// <summary>
        /// Makes one Account-type price per row, in the query's currency-then-price order.
        /// </summary>
        protected virtual IEnumerable<PriceData> LoadCustomerPrices(Table t)
        {
            var result = new List<PriceData>();
            for (var i = 0; i < t.RowCount; i++)
            {
                result.Add(new PriceData
                {
                    PriceType = PriceType.Account,
                    CurrencyId = t.GetValueAsInt64(i, "Discount_Currency_ID"),
                    Price = t.GetValueAsDecimal(i, "Discount_Discount01")
                });
            }
            return result;
        }

        /// <summary>
        /// Splits each row into up to five Special prices, with column j becoming price group j.
        /// For example, a row with 10, 0, 8, 0, 0 gives two entries, group 1 at 10 and group 3 at
        /// 8. Zero columns are skipped.
        /// </summary>
        protected virtual IEnumerable<PriceData> LoadScalePrices(Table t)
        {
            var result = new List<PriceData>();
            for (var i = 0; i < t.RowCount; i++)
            {
                var currencyId = t.GetValueAsInt64(i, "Discount_Currency_ID");

                for (var j = 1; j < 6; j++)
                {
                    var price = t.GetValueAsDecimal(i, $"Discount_Discount0{j}");
                    if (price != decimal.Zero)
                    {
                        result.Add(new PriceData
                        {
                            PriceType = PriceType.Special,
                            CurrencyId = currencyId,
                            Price = price,
                            GroupNumber = (PriceGroupNumber)j
                        });
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// For each row it builds caption translations for languages 1 to 10: discount captions
        /// come from the joined caption columns, type captions from the business object's caption
        /// key. It then adds five entries, one per price group, with zero percents included. All
        /// five entries of a row share the same two TranslationValue objects.
        /// </summary>
        protected virtual IEnumerable<SalesDiscountData> LoadDiscounts(Table t)
        {
            var result = new List<SalesDiscountData>();
            for (var i = 0; i < t.RowCount; i++)
            {
                var boId = t.GetValueAsInt64(i, "Discount_BOID");
                // A BOID outside the four known discount objects throws here and aborts the whole
                // load.
                var typeId = GetDiscountType(boId);
                var discountGroupId = t.GetValueAsInt64(i, "Discount_Account_Sales_DiscountGroup_Dimension_ID");
                var captionKey = portal.ConfigurationInfo.BusinessObjectInfos[boId].CaptionKey;

                var discountCaption = new TranslationValue();
                var discountTypeCaption = new TranslationValue();
                for (var j = 1; j < 11; j++)
                {
                    discountCaption.AddTranslation(j, t.GetValueAsString(i, $"Caption_Caption{j:00}"));
                    discountTypeCaption.AddTranslation(j, portal.Translation.GetFieldCaption(captionKey, j.ToString("00"), null));
                }

                for (var j = 1; j < 6; j++)
                {
                    var discountPercent = t.GetValueAsDecimal(i, $"Discount_Discount0{j}");
                    result.Add(new SalesDiscountData { DiscountType = typeId, GroupNumber = (PriceGroupNumber)j, DiscountPercent = discountPercent, DiscountCaption = discountCaption, DiscountTypeCaption = discountTypeCaption, CustomerDiscountGroupId = discountGroupId });
                }
            }
            return result;
        }

        /// <summary>
        /// Maps a discount business-object ID to its SalesDiscountType. Any other ID raises an
        /// ArgumentException.
        /// </summary>
        protected SalesDiscountType GetDiscountType(long boid)
        {
            if (boid == Objects.ProductSalesDiscount.Id)
            {
                return SalesDiscountType.Product;
            }

            if (boid == Objects.ProductGroupSalesDiscount.Id)
            {
                return SalesDiscountType.ProductGroup;
            }

            if (boid == Objects.ProductAccountGroupSalesDiscount.Id)
            {
                return SalesDiscountType.ProductGroupCustomerGroup;
            }

            if (boid == Objects.AccountGroupSalesDiscount.Id)
            {
                return SalesDiscountType.CustomerGroup;
            }

            throw new ArgumentException("Unsupported discount type");
        }

        /// <summary>
        /// Empty by default; it is called after the query dictionary is built and before it is run.
        /// </summary>
        protected virtual void OnBeforeGetData(SalesPriceCalculatorParameters parameters, Dictionary<string, string> sqls)
        {
        }

        /// <summary>
        /// Empty by default; it is called with the finished source and the raw tables, so an
        /// override can read extra queried tables into the source.
        /// </summary>
        protected virtual void OnAfterGetData(SalesPriceCalculatorSource result, IDictionary<string, Table> tables, SalesPriceCalculatorParameters parameters)
        {
        }
    }
}
