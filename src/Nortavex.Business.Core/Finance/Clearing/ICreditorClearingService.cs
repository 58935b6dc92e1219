/*
 * Contract for creditor clearing: clear documents from parameters, optionally against an open
 * balance, and undo clearing payments by document ids.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Clearing
{
    public interface ICreditorClearingService
    {
        void ClearDocuments(ClearingParameters clearingParameters);
        void ClearDocuments(ClearingParameters clearingParameters, OpenBalance balance);
        void UndoClearingPayment(IEnumerable<long> documentIds);
        bool GetUndoClearingPaymentHasDocumentsToDelete(IEnumerable<long> documentIds);
    }
}
