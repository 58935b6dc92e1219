/*
 * Sets up the product reference import on the base gateway. It fixes the business object and
 * allows only the CreateAlways option. Every other import step comes from the base class.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Portal = OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Tools;
using System.Windows.Forms;
using static Nortavex.Business.Constants;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.SharedClasses;

namespace Nortavex.Connectivity.DataImport
{
    public class ProductReferencesGateway : Gateway
    {
        public ProductReferencesGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Any other option throws here, before m_BOGUID is set, so no gateway is built.
            if (config.Option != ImportOption.CreateAlways)
            {
                throw new ArgumentException(String.Format("Unsupported option [{0}]. Supported: [CreateAlways]", config.Option));
            }

            this.m_BOGUID = Products.Objects.ProductReference.Guid;
        }
    }
}
