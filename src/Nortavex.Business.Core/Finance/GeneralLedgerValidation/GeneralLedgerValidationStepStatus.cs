/*
 * Two outcomes for a validation step; Ok is 0 and so the default.
 */
namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public enum GeneralLedgerValidationStepStatus
    {
        Ok,
        Error
    }
}
