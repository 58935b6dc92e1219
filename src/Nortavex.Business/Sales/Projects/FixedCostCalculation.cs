/*
 * Builds a single invoice line for a fixed amount on one product and variant, as an ICalculation.
 * CreateInvoiceLines reads the invoice's currency, rates, company and date. It fills one document
 * line with quantity 1, the stored amount, the current user and a tax code from the price table.
 * It then hands the line to an AddServices helper to complete. The amount, product and variant are
 * set once in the constructor.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.DocumentServer;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Products;
using System;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser.Infos;
using Nortavex.Business;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Sales.Projects
{
    internal class FixedCostCalculation : ICalculation
    {
        private decimal m_Amount;
        private long m_ProductID;
        private long m_ProductVariantID;

        public FixedCostCalculation(decimal amount, long productID, long productVariantID)
        {
            m_Amount = amount;
            m_ProductID = productID;
            m_ProductVariantID = productVariantID;
        }
        /// <summary>
        /// Returns a list holding exactly one line; the line is created on the invoice but is not
        /// saved here.
        /// </summary>
        public List<BusinessItem> CreateInvoiceLines(long[] boids, long[] ids, Invoice invoice)
        {
            List<BusinessItem> invoiceLinesGenerated = new List<BusinessItem>();
            long currID = Convert.ToInt64(invoice.Properties["SalesDocument_Currency_ID"].Value);
            long baseCur = Convert.ToInt64(invoice.Properties["SalesDocument_Currency_ID"].Value);
            decimal currRate = Convert.ToDecimal(invoice.Properties["SalesDocument_CurrencyRate"].Value);
            decimal inputRate = Convert.ToDecimal(invoice.Properties["SalesDocument_Input_CurrencyRate"].Value);
            long companyID = Convert.ToInt64(invoice.Properties["SalesDocument_Company_ID"].Value);
            DateTime date = invoice.Properties["SalesDocument_Date"].ValueAsDateTime;

            AddServices services = (AddServices)invoice.CreateItem(Constants.Sales.Objects.SelectServices.Guid, false);
            services.Properties["Runtime_Product_ID"].Value = m_ProductID;
            services.Properties["Runtime_ProductVariant_ID"].Value = m_ProductVariantID;

            BusinessItem invoiceLine = invoice.CreateDocumentItem();
            invoiceLine.Properties["SalesDocumentItem_Quantity"].Value = 1;
            invoiceLine.Properties["SalesDocumentItem_Prize"].Value = m_Amount;
            invoiceLine.Properties["SalesDocumentItem_Personnel_ID"].Value = invoice.Portal.User.ID;
            invoiceLine.Properties["SalesDocumentItem_Product_ID"].Value = m_ProductID;
            invoiceLine.Properties["SalesDocumentItem_ProductVariant_ID"].Value = m_ProductVariantID;
            // The tax code lookup uses the variant ID when it is nonzero and the product ID
            // otherwise; for example, variant 0 and product 42 queries row 42.
            invoiceLine.Properties["SalesDocumentItem_TaxCode_ID"].Value = invoice.Portal.GetSQLValue("SELECT ProductVariantPrize_Sales_Taxcode_ID FROM terpProductsVariantsPrizes WHERE ProductVariantPrize_ID=" + (m_ProductVariantID != 0 ? m_ProductVariantID : m_ProductID));
            // CreateDocumentLine completes the line from the invoice values read at the top of
            // this method.
            services.CreateDocumentLine(invoiceLine, currID, 0, baseCur, currRate, companyID, date, inputRate, 0, 0);
            invoiceLinesGenerated.Add(invoiceLine);

            return invoiceLinesGenerated;
        }
    }
}
