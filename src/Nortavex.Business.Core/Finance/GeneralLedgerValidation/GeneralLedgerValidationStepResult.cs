/*
 * Holds one validation step's message and status, plus a settable action for showing its details.
 */
using System;
namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class GeneralLedgerValidationStepResult
    {
        public string Message { get; set; }
        public GeneralLedgerValidationStepStatus Status { get; set; }
        public Action ShowDetails { get; set; }
    }
}
