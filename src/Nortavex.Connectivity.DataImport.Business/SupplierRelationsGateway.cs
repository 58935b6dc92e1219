/*
 * Reuses ProductVariantAccountGateway for supplier relations, changing only the business object
 * GUID.
 */
using System;


using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;

using Nortavex.Connectivity.DataImport.Gateways;

namespace Nortavex.Connectivity.DataImport
{
    public class SupplierRelationsGateway : ProductVariantAccountGateway, IGateway
    {
        public SupplierRelationsGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Products.Objects.SupplierRelation.Guid;
        }
    }
}
