/*
 * Same member set as the creditor clearing contract, for debtors: two clearing overloads, one with
 * an open balance, plus undo by document ids.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Clearing
{
    public interface IDebtorClearingService
    {
        void ClearDocuments(ClearingParameters clearingParameters);
        void ClearDocuments(ClearingParameters clearingParameters, OpenBalance balance);
        void UndoClearingPayment(IEnumerable<long> documentIds);
        bool GetUndoClearingPaymentHasDocumentsToDelete(IEnumerable<long> documentIds);
    }
}
