/*
 * A validation step exposes an id and two translation keys, tells whether it applies to a date
 * range, and runs for a company and chart of accounts.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public interface IGeneralLedgerValidationStep
    {
        long Id { get; }
        string StepCaptionTranslationKey { get; }
        string DescriptionTranslationKey { get; }
        bool IsApplicable(DateTime start, DateTime end);
        GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI);
    }
}
