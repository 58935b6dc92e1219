/*
 * Holds the project task gateway and six price and discount gateways. The task gateway accepts
 * only CreateAlways. For new tasks it sets the import activation flag, and for every task it sets
 * SuppressDisposition before the base import runs. Each price and discount gateway only passes a
 * different business object GUID to ProductPriceAndDiscountGateway, which does all of the
 * importing.
 */
using System;
using System.Collections;


using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

using OblaTec.BusinessSuite.Projects.Tasks;

namespace Nortavex.Connectivity.DataImport
{
    internal class ProjectTasksGateway : Gateway, IGateway
    {
        public ProjectTasksGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Any option other than CreateAlways is rejected while the gateway is being built,
            // before any data is read.
            if (config.Option != ImportOption.CreateAlways)
            {
                throw new ArgumentException("Unsupported create/update option. Supported: Create Data");
            }

            // The business object is fixed by this literal GUID instead of a named constant,
            // unlike the other gateways here.
            m_BOGUID = "35b92f66-a54c-4fc5-adc1-47789c0ad549";
            // Rows without a name, start date or project id count as incomplete for the base
            // gateway.
            m_RequiredFields.Add("ProjectTask_Name");
            m_RequiredFields.Add("ProjectTask_StartDate");
            m_RequiredFields.Add("ProjectTask_Project_ID");
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // As in the other gateways, only items still without an id get the activation flag.
            if ((ActivationAfterImport) && (bItem.ID == 0))
            {
                bItem.Properties["ProjectTask_ImportRequiresActivation"].Value = true;
            }

            ((TaskBase)bItem).SuppressDisposition = true;

            // SuppressDisposition is set beforehand on the item cast to TaskBase, so an item of
            // any other type throws InvalidCastException before the base import runs.
            base.ImportItem(bItem, values, dbs);
        }
    }

    /// <summary>
    /// This gateway and the five that follow differ only in the business object GUID passed to the
    /// base class, which decides which price or discount items are written.
    /// </summary>
    public class PurchaseProductDiscountGateway : ProductPriceAndDiscountGateway
    {
        public PurchaseProductDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductPurchaseDiscount.Guid)
        {
        }
    }

    public class PurchaseProductGroupDiscountGateway : ProductPriceAndDiscountGateway
    {
        public PurchaseProductGroupDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductGroupPurchaseDiscount.Guid)
        {
        }
    }

    public class PurchaseProductPriceGateway : ProductPriceAndDiscountGateway
    {
        public PurchaseProductPriceGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductPurchasePrice.Guid)
        {
        }
    }

    public class PurchaseSupplierPriceGateway : ProductPriceAndDiscountGateway
    {
        public PurchaseSupplierPriceGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.AccountPurchasePrice.Guid)
        {
        }
    }

    public class SalesCustomerGroupDiscountGateway : ProductPriceAndDiscountGateway
    {
        public SalesCustomerGroupDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.AccountGroupSalesDiscount.Guid)
        {
        }
    }

    public class SalesCustomerPriceGateway : ProductPriceAndDiscountGateway
    {
        public SalesCustomerPriceGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.AccountSalesPrice.Guid)
        {
        }
    }
}
