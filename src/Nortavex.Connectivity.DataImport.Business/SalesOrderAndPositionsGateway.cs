using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class SalesOrderAndPositionsGateway : SalesDocumentAndPositionAndPositionsGateway, IGateway
    {
        public SalesOrderAndPositionsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // Sets the business object of the imported documents. This must run after the base
            // constructor, which does not set it.
            m_BOGUID = "1acef6e3-dc4c-4fc3-8789-a2896089b74d";
        }
    }
}
