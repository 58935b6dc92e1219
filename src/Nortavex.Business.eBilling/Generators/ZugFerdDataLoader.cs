/*
 * Builds an EBillingData from three selects, each run through Select: the document header with its
 * account and currency, the company's own account and sales bank account, and the document lines
 * that count toward the sum. The header must be read first, because the company query is keyed by
 * the header's company ID. A missing header or company row makes Load throw BW2Exception, while a
 * document with no matching lines gives empty Rows. The debtor comes from the header row and the
 * creditor from the company row; both go through GetName and GetAddress because both queries
 * return the same Account_ columns.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Nortavex.Connectivity.eBilling.Interfaces;

namespace Nortavex.Business.eBilling.Generators
{
    /// <summary>
    /// Reads a sales invoice or credit note with its company (the creditor), its account (the
    /// debtor) and its lines into <see cref="EBillingData"/>, from the same tables and columns the
    /// provider XML generators read.
    /// </summary>
    public class ZugFerdDataLoader
    {
        /// <summary>
        /// Used both to create the database scripts and, in GetAddress, to look up country codes in
        /// the cache.
        /// </summary>
        private readonly Portal portal;

        public ZugFerdDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Runs one select with its value passed as the parameter @1.
        /// </summary>
        private OblaTec.BW2Browser.Tools.Table Select(string sql, object value)
        {
            // Each call creates and disposes its own script, so the three queries in Load run one
            // after another rather than as one batch.
            using (var dbs = portal.CreateDBScript())
            {
                // The table name given here is the one read back on the next line, and the value
                // is bound to @1.
                dbs.AddSelect("result", sql, value);
                return dbs.Execute().GetTable("result");
            }
        }

        public EBillingData Load(long documentId)
        {
            // The account is inner-joined, so a document whose account row is missing returns no
            // row and hits the same exception as an unknown ID; the currency is left-joined, so a
            // missing currency only leaves Currency_Code empty.
            OblaTec.BW2Browser.Tools.Table document = Select(
                "SELECT [SalesDocument_BOID], [SalesDocument_Number], [SalesDocument_Date], [SalesDocument_DateDue], " +
                "[SalesDocument_AmountTotal], [SalesDocument_AmountTax], [SalesDocument_Company_ID], [Currency_Code], " +
                "[Account_FirstName], [Account_LastName], [Account_Street], [Account_AddressLine2], [Account_PostalCode], " +
                "[Account_City], [Account_Country_Dimension_ID] " +
                "FROM [terpSalesDocuments] INNER JOIN [terpAccounts] ON [Account_ID] = [SalesDocument_Account_ID] " +
                "LEFT OUTER JOIN [terpCurrencies] ON [Currency_ID] = [SalesDocument_Currency_ID] " +
                "WHERE [SalesDocument_ID] = @1", documentId);
            if (document.RowCount == 0)
            {
                throw new BW2Exception("There is no sales document with such ID");
            }

            // The bank account is left-joined, so a company with no sales bank account still
            // returns a row, and the IBAN and BIC then convert to empty strings.
            OblaTec.BW2Browser.Tools.Table company = Select(
                "SELECT [Account_FirstName], [Account_LastName], [Account_Street], [Account_AddressLine2], [Account_PostalCode], " +
                "[Account_City], [Account_Country_Dimension_ID], [Company_VATNumber], [BankAccount_IBAN], [BankAccount_BankIdentifierCode] " +
                "FROM [terpCompanies] INNER JOIN [terpAccounts] ON [Account_ID] = [Company_Account_ID] " +
                "LEFT OUTER JOIN [terpBankAccounts] ON [BankAccount_ID] = [Company_Sales_BankAccount_ID] " +
                "WHERE [Company_ID] = @1", document.GetValue("SalesDocument_Company_ID"));
            if (company.RowCount == 0)
            {
                throw new BW2Exception("The company of the sales document is missing");
            }

            // Only lines flagged IncludeInSum = 1 are read, in NodeOrder so the rows keep the
            // document's order; tax code, product, variant and unit are all left-joined, so a line
            // without them is still returned with empty values.
            OblaTec.BW2Browser.Tools.Table lines = Select(
                "SELECT [SalesDocumentItem_Name], [SalesDocumentItem_Quantity], [SalesDocumentItem_UnitFactor], [SalesDocumentItem_Prize], " +
                "[SalesDocumentItem_Discount], [SalesDocumentItem_Amount], [SalesDocumentItem_AmountTax], [Taxcode_Percent], " +
                "[Product_Code], [ProductVariant_Code], [Unit_UNECE_UOM_Code] " +
                "FROM [terpSalesDocumentsItems] LEFT OUTER JOIN [terpTaxcodes] ON [Taxcode_ID] = [SalesDocumentItem_Taxcode_ID] " +
                "LEFT OUTER JOIN [terpProducts] ON [Product_ID] = [SalesDocumentItem_Product_ID] " +
                "LEFT OUTER JOIN [terpProductsVariants] ON [ProductVariant_ID] = [SalesDocumentItem_ProductVariant_ID] " +
                "LEFT OUTER JOIN [terpUnits] ON [Unit_ID] = [SalesDocumentItem_Unit_ID] " +
                "WHERE [SalesDocumentItem_SalesDocument_ID] = @1 AND [SalesDocumentItem_IncludeInSum] = 1 " +
                "ORDER BY [SalesDocumentItem_NodeOrder]", documentId);

            // Any BOID other than the credit note's is written as an invoice. Amounts pass through
            // ToDecimal, so empty values become 0, while dates and texts are converted directly.
            var data = new EBillingData
            {
                DocumentType = Convert.ToInt64(document.GetValue("SalesDocument_BOID")) == Constants.Sales.Objects.CreditNote.Id
                    ? EBillingDocumentType.CreditNote
                    : EBillingDocumentType.Invoice,
                Number = Convert.ToString(document.GetValue("SalesDocument_Number")),
                DocumentDate = Convert.ToDateTime(document.GetValue("SalesDocument_Date")),
                DateDue = Convert.ToDateTime(document.GetValue("SalesDocument_DateDue")),
                CurrencyCode = Convert.ToString(document.GetValue("Currency_Code")),
                Amount = ToDecimal(document.GetValue("SalesDocument_AmountTotal")),
                AmountTax = ToDecimal(document.GetValue("SalesDocument_AmountTax")),
                DebtorName = GetName(document, 0),
                DebtorAddress = GetAddress(document, 0),
                CreditorName = GetName(company, 0),
                CreditorAddress = GetAddress(company, 0),
                CreditorVatNumber = Convert.ToString(company.GetValue("Company_VATNumber")),
                CreditorIban = Convert.ToString(company.GetValue("BankAccount_IBAN")),
                CreditorBic = Convert.ToString(company.GetValue("BankAccount_BankIdentifierCode"))
            };

            // The capacity is preset to the number of lines; the list is filled in query order.
            var rows = new List<EBillingDataRow>(lines.RowCount);
            for (int i = 0; i < lines.RowCount; i++)
            {
                decimal quantity = ToDecimal(lines.GetValue(i, "SalesDocumentItem_Quantity"));
                decimal priceBasis = ToDecimal(lines.GetValue(i, "SalesDocumentItem_UnitFactor"));
                decimal price = ToDecimal(lines.GetValue(i, "SalesDocumentItem_Prize"));
                decimal discountAmount = ToDecimal(lines.GetValue(i, "SalesDocumentItem_Discount"));
                // The line discount is spread over the quantity to give the discount per price basis.
                decimal priceDiscount = quantity == 0 ? 0 : Math.Round(discountAmount / quantity * (priceBasis == 0 ? 1 : priceBasis), 2);

                // PriceBasis gets the same 0-to-1 substitution as the discount, so PriceNet and
                // PriceDiscount refer to one basis; with price 200 and discount 75, PriceNet is
                // 125. AmountNet and AmountTax come from the stored line values and are not
                // recomputed from price and quantity.
                rows.Add(new EBillingDataRow
                {
                    ProductCode = Convert.ToString(lines.GetValue(i, "Product_Code")),
                    ProductVariantCode = Convert.ToString(lines.GetValue(i, "ProductVariant_Code")),
                    Text = Convert.ToString(lines.GetValue(i, "SalesDocumentItem_Name")),
                    Quantity = quantity,
                    UnitCode = Convert.ToString(lines.GetValue(i, "Unit_UNECE_UOM_Code")),
                    PriceBasis = priceBasis == 0 ? 1 : priceBasis,
                    PriceNetBeforeDiscount = price,
                    PriceDiscount = priceDiscount,
                    PriceNet = price - priceDiscount,
                    DiscountAmount = discountAmount,
                    AmountNet = ToDecimal(lines.GetValue(i, "SalesDocumentItem_Amount")),
                    AmountTax = ToDecimal(lines.GetValue(i, "SalesDocumentItem_AmountTax")),
                    TaxPercent = ToDecimal(lines.GetValue(i, "Taxcode_Percent"))
                });
            }

            // Rows is set only after every line has been built.
            data.Rows = rows;
            return data;
        }

        /// <summary>
        /// An empty first name gives the last name alone, with no leading space; otherwise the two
        /// are joined with one space.
        /// </summary>
        private static string GetName(OblaTec.BW2Browser.Tools.Table table, int row)
        {
            string firstName = Convert.ToString(table.GetValue(row, "Account_FirstName"));
            string lastName = Convert.ToString(table.GetValue(row, "Account_LastName"));
            return string.IsNullOrEmpty(firstName) ? lastName : firstName + " " + lastName;
        }

        /// <summary>
        /// Not static, because the country code lookup needs the portal's cache.
        /// </summary>
        private EbillingDataAddress GetAddress(OblaTec.BW2Browser.Tools.Table table, int row)
        {
            // A null or DBNull country ID gives an empty CountryCode; otherwise the dimension's
            // text is taken through the "[{Dimension_Code}]" pattern.
            object countryId = table.GetValue(row, "Account_Country_Dimension_ID");
            return new EbillingDataAddress
            {
                AddressLineOne = Convert.ToString(table.GetValue(row, "Account_Street")),
                AddressLineTwo = Convert.ToString(table.GetValue(row, "Account_AddressLine2")),
                PostalCode = Convert.ToString(table.GetValue(row, "Account_PostalCode")),
                City = Convert.ToString(table.GetValue(row, "Account_City")),
                CountryCode = countryId == null || countryId is DBNull
                    ? string.Empty
                    : portal.Cache.GetItemText(Convert.ToInt64(countryId), "[{Dimension_Code}]")
            };
        }

        /// <summary>
        /// Needed for left-joined columns such as Taxcode_Percent, which can be empty; they are
        /// treated as 0.
        /// </summary>
        private static decimal ToDecimal(object value)
        {
            return value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
        }
    }
}
