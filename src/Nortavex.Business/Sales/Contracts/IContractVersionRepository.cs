/*
 * Reads contract data: the debtor documents of one version or of a whole contract, the versions of
 * one or several contracts, and the items of one document in the form used by the difference
 * calculator.
 */
namespace Nortavex.Business.Sales.Contracts
{
   using System.Collections.Generic;

   public interface IContractVersionRepository
   {
      IEnumerable<ContractDebtorDocumentInfo> LoadVersionDebtorDocuments(long versionId);

      IEnumerable<ContractDebtorDocumentInfo> LoadAllDebtorDocuments(long contractId);

      IEnumerable<ContractVersionInfo> LoadAllVersions(long contractId);

      IEnumerable<ContractVersionInfo> LoadAllVersions(IEnumerable<long> contractIds);

      IEnumerable<DocumentDifferenceCalculator.DocumentItem> LoadItems(long documentId);
   }
}
