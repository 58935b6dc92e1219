/*
 * One line of a license contract: its package IDs and code, quantity, unit price and amount, all
 * fixed at construction.
 */
namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseContractItem
    {
        public long PackageId { get; private set; }
        public long PackageNortavexId { get; private set; }
        public long ContractLineId { get; private set; }
        public int Quantity { get; private set; }
        public decimal Price { get; private set; }
        public decimal Amount { get; private set; }
        public string PackageCode { get; private set; }

        /// <summary>
        /// The first argument is the contract line ID and goes into ContractLineId.
        /// FillContractLines matches lines to spreadsheet rows through that ID, not PackageId.
        /// </summary>
        public LicenseContractItem(long contractItemId, long packageId, long packageNortavexId, string packageCode, int quantity, decimal price, decimal amount)
        {
            PackageId = packageId;
            PackageNortavexId = packageNortavexId;
            PackageCode = packageCode;
            ContractLineId = contractItemId;
            Quantity = quantity;
            Price = price;
            Amount = amount;
        }
    }
}
