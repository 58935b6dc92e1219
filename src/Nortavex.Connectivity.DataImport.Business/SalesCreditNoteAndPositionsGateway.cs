using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class SalesCreditNoteAndPositionsGateway : SalesDocumentAndPositionAndPositionsGateway, IGateway
    {
        public SalesCreditNoteAndPositionsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Sets the business object of the imported documents. This must run after the base
            // constructor, which does not set it.
            m_BOGUID = "f7bb890d-c2eb-4867-8e9f-09c36a11419e";
        }
    }
}
