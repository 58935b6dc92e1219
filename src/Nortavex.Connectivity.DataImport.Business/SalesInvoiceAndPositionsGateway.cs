using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class SalesInvoiceAndPositionsGateway : SalesDocumentAndPositionAndPositionsGateway, IGateway
    {
        public SalesInvoiceAndPositionsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Sets the business object of the imported documents. This must run after the base
            // constructor, which does not set it.
            m_BOGUID = "7265cc81-e817-4790-a3eb-3a7a048498ce";
        }
    }
}
