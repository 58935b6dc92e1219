/*
 * Builds clearing parameters for creditor (purchase) documents and passes them, with a
 * cost-reduction balance, to the creditor clearing service. The abstract base reads the requested
 * rows from terpPurchaseDocuments. Company, site, account and currency come from the first
 * returned row, and the ID/BOID pair of every returned row is added. The concrete handler resolves
 * ICreditorClearingService from the container and calls ClearDocuments with those parameters and
 * an OpenBalance.
 */
using System;
using System.Linq;
using Nortavex.Business.Finance.Clearing;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public abstract class ClearCreditorDocumentsCommandHandler<T> : CommandHandlerBase<T> where T : Commands.ClearCreditorDocumentsCommand
    {
        public ClearCreditorDocumentsCommandHandler(OblaTec.BW2Browser.Portal portal) : base(portal)
        {
        }

        protected ClearingParameters CreateClearingParameters(T command)
        {
            var ids = command.Documents;

            // An empty document list throws here, before any query is sent.
            if (!ids.Any())
                throw  new ArgumentException("documentIds");
             

            // The IN list is each document's ToQuerySubString joined by commas, so three documents
            // give three comma-separated entries.
            var query = "SELECT PurchaseDocument_ID, PurchaseDocument_BOID\r\n"
                        + ", PurchaseDocument_Company_ID, PurchaseDocument_CompanySite_ID\r\n"
                        + ", PurchaseDocument_Account_ID, PurchaseDocument_Currency_ID\r\n"
                        + "FROM terpPurchaseDocuments\r\n"
                        + "WHERE PurchaseDocument_ID IN (\r\n" + string.Join(",", ids.Select(x => x.UniqueId.ToQuerySubString())) + "\r\n)";
 
            var t = Portal.GetTable(query);

 
            // The four header values are read from row 0 only. Values in later rows are never
            // compared against them.
            var parameters = new ClearingParameters(
                t.GetValueAsInt64(0, "PurchaseDocument_Company_ID")
                , t.GetValueAsInt64(0, "PurchaseDocument_CompanySite_ID")
                , t.GetValueAsInt64(0, "PurchaseDocument_Account_ID")
                , t.GetValueAsInt64(0, "PurchaseDocument_Currency_ID")) {ClearingDate = command.ClearingDate};

            // Every returned row, row 0 included, adds its ID/BOID pair. A requested id with no
            // matching row is simply left out of the parameters.
            for (var i=0; i < t.RowCount; i++)
            {
                parameters.AddDocumentId(new ObjectModel.ItemUniqueId(t.GetValueAsInt64(i, "PurchaseDocument_ID"), t.GetValueAsInt64(i, "PurchaseDocument_BOID")));
            }
             

            return parameters;
        }
    }

    public class ClearCreditorDocumentsWithCostReductionCommandHandler : ClearCreditorDocumentsCommandHandler<Commands.ClearCreditorDocumentsWithCostReductionCommand>
    {

        public ClearCreditorDocumentsWithCostReductionCommandHandler(OblaTec.BW2Browser.Portal portal) : base(portal)
        {
        }

        public override void Handle(Commands.ClearCreditorDocumentsWithCostReductionCommand command, ProcessingContext context)
        {
            var parameters = CreateClearingParameters(command);
 

            var service = Nortavex.ContainerFactory.GetItem<ICreditorClearingService>(null);

            // The cost-reduction amount is negated (25.00 becomes -25.00) and paired with the
            // cost-reduction financial account. An empty string and null fill the remaining two
            // arguments.
            var openBalance = new OpenBalance(-command.CostReductionAmount, command.CostReductionFinancialAccountId, string.Empty, null);

            service.ClearDocuments(parameters, openBalance);
        }
    }
}
