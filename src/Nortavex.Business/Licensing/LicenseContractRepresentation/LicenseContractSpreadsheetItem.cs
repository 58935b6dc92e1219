/*
 * Immutable pair linking a contract line's ID to its package's Nortavex ID; the constructor's
 * contractItemId becomes ContractLineId.
 */
namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseContractSpreadsheetItem {
        public long PackageNortavexId { get; private set; }
        public long ContractLineId { get; private set; }

        public LicenseContractSpreadsheetItem(long contractItemId, long packageNortavexId)
        {
            PackageNortavexId = packageNortavexId;
            ContractLineId = contractItemId;
        }
    }
}
