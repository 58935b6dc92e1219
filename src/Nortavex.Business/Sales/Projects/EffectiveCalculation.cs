/*
 * Turns a set of services into invoice lines by delegating to a services helper. The constructor
 * stores the grouping, product and variant IDs; each call creates a helper from the invoice, sets
 * its product, variant and project, and asks it for the lines.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.DocumentServer;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Products;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Sales.Projects
{
    /// <summary>
    /// Groups the given services into invoice lines through the service grouping, using the
    /// grouping's product and variant and the invoice's project.
    /// </summary>
    internal class EffectiveCalculation : ICalculation
    {
        private long m_ServiceGroupingID;
        private long m_ServiceGroupingProductID;
        private long m_ServiceGroupingProductVariantID;

        public EffectiveCalculation(long serviceGroupingID, long serviceGroupingProductID, long serviceGroupingProductVariantID)
        {
            m_ServiceGroupingID = serviceGroupingID;
            m_ServiceGroupingProductID = serviceGroupingProductID;
            m_ServiceGroupingProductVariantID = serviceGroupingProductVariantID;
        }

        public List<BusinessItem> CreateInvoiceLines(long[] boids, long[] ids, Invoice invoice)
        {
            // A new helper is created from the invoice on each call, so values set on it stay with
            // that invoice.
            AddServices services = (AddServices)invoice.CreateItem(Constants.Sales.Objects.SelectServices.Guid, false);
            services.Properties["Runtime_Product_ID"].Value = m_ServiceGroupingProductID;
            services.Properties["Runtime_ProductVariant_ID"].Value = m_ServiceGroupingProductVariantID;
            // The project is read from the invoice when the call runs, not stored here.
            services.Properties["Runtime_Project_ID"].Value = invoice.Properties["SalesDocument_Project_ID"].Value;
            // The boids and ids arrays are passed through unchanged with the stored grouping ID,
            // and the last argument is always 0.
            return services.GetListOfInvoiceLines(boids, ids, m_ServiceGroupingID, 0);
        }
    }
}
