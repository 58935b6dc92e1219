namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    /// <summary>
    /// Pairs a contract line ID with its package NortavexID; the first constructor argument is the
    /// line ID.
    /// </summary>
    public class LicenseContractItemPackage
    {
        public long PackageNortavexId { get; private set; }
        public long ContractLineId { get; private set; }
        public LicenseContractItemPackage(long contractItemId, long packageNortavexId)
        {
            PackageNortavexId = packageNortavexId;
            ContractLineId = contractItemId;
        }
    }
}
