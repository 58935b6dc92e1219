/*
 * Outcomes of a CAL availability query; Available is 0, the default.
 */
namespace Nortavex.Business.License
{
    public enum CalAvailability
    {
        Available,
        ModuleNotLicensed,
        AllModuleLicensesInUse,
        AllLicensesInUse
    }
}
