/*
 * Imports sales orders with their lines by reusing the shared document-and-lines import and
 * setting only the order business object as target.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class SalesOrderAndPositionsGateway : SalesDocumentAndPositionAndPositionsGateway, IGateway
    {
        public SalesOrderAndPositionsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Sales.Objects.Order.Guid;
        }
    }
}
