/*
 * Declares four sales price and discount gateways that only pass a business object GUID to
 * ProductPriceAndDiscountGateway. That GUID decides which kind of price or discount item the
 * shared base logic imports.
 */
using System;


using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Customer group discounts on products; the body stays empty because the GUID is the only
    /// difference.
    /// </summary>
    public class SalesProductCustomerGroupDiscountGateway : ProductPriceAndDiscountGateway
    {
        public SalesProductCustomerGroupDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductAccountGroupSalesDiscount.Guid)
        {
        }
    }

    public class SalesProductDiscountGateway : ProductPriceAndDiscountGateway
    {
        public SalesProductDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductSalesDiscount.Guid)
        {
        }
    }

    public class SalesProductGroupDiscountGateway : ProductPriceAndDiscountGateway
    {
        public SalesProductGroupDiscountGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductGroupSalesDiscount.Guid)
        {
        }
    }

    /// <summary>
    /// Sales prices per product use the same base logic with their own GUID.
    /// </summary>
    public class SalesProductPriceGateway : ProductPriceAndDiscountGateway
    {
        public SalesProductPriceGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver, Nortavex.Business.Constants.Products.Objects.ProductSalesPrice.Guid)
        {
        }
    }
}
