/*
 * Kinds of license package quantity, implicitly numbered 0 to 5 in declaration order, so
 * reordering changes their values.
 */
namespace Nortavex.Business.License
{
    public enum LicensePackageQuantityType
    {
        DatabaseQuotaMb,
        ArchiveQuotaMb,
        NumberOfCompanies,
        NumberOfAdditionalCompanies,
        NumberOfWebUsers,
        NumberOfCampaignTargets
    }
}
