/*
 * Clears debtor (sales) documents through IDebtorClearingService. One GetTables call runs two
 * queries: the first lists the ID and BOID of every requested document, and the second reads
 * company, site, account and currency for the first requested document only. Those four values and
 * the command's clearing date seed ClearingParameters. Each ID/BOID row from the first table is
 * then added, and ClearDocuments is called without an open balance.
 */
using System.Linq;
using Nortavex.Business.Finance.Clearing;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class ClearDebtorDocumentsCommandHandler : CommandHandlerBase<Commands.ClearDebtorDocumentsCommand>
    {

        public ClearDebtorDocumentsCommandHandler(OblaTec.BW2Browser.Portal portal) : base(portal)
        {
        }

        public override void Handle(Commands.ClearDebtorDocumentsCommand command, ProcessingContext context)
        {
            var service = Nortavex.ContainerFactory.GetItem<IDebtorClearingService>(null);

            // tables[0] holds the id pairs and tables[1] the header values, matching the order of
            // the queries array.
            var tables = LoadDocumentsTable(command.Documents, context);

            // The header comes from the first document in the command's sequence, not from the
            // first row of tables[0].
            var clearingParameters = new ClearingParameters(
                tables[1].GetValueAsInt64(0, "SalesDocument_Company_Id")
                , tables[1].GetValueAsInt64(0, "SalesDocument_CompanySite_Id")
                , tables[1].GetValueAsInt64(0, "SalesDocument_Account_Id")
                , tables[1].GetValueAsInt64(0, "SalesDocument_Currency_Id")) {ClearingDate = command.ClearingDate};

            for (var i = 0; i < tables[0].RowCount; i++)
            {
                clearingParameters.AddDocumentId(new ObjectModel.ItemUniqueId(tables[0].GetValueAsInt64(i, "SalesDocument_Id"), tables[0].GetValueAsInt64(i, "SalesDocument_BoId")));
            }

            service.ClearDocuments(clearingParameters);
        }

        /// <summary>
        /// documentIds is enumerated more than once, once by Select and once by First. On an empty
        /// sequence the join yields an empty IN list, and First then throws
        /// InvalidOperationException before the queries run.
        /// </summary>
        private OblaTec.BW2Browser.Tools.Table[] LoadDocumentsTable(System.Collections.Generic.IEnumerable<Structures.IDocumentIdProvider> documentIds, ProcessingContext context)
        {
            var queries = new[]
            {
                "SELECT SalesDocument_ID, SalesDocument_BOID " +
                " FROM terpSalesDocuments " +
                " WHERE SalesDocument_ID IN (" +
                string.Join(", ", documentIds.Select(x => x.UniqueId.ToQuerySubString())) + ")",
                "SELECT SalesDocument_Company_Id, SalesDocument_CompanySite_Id, SalesDocument_Account_Id, SalesDocument_Currency_Id " +
                "FROM terpSalesDocuments " +
                " WHERE SalesDocument_ID =" + documentIds.First().UniqueId.ToQuerySubString() 
            };
            return Portal.GetTables(queries);
        }
    }
}
