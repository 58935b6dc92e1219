using System.Collections.Generic;

namespace Nortavex.Connectivity.eBilling
{
    /// <summary>
    /// Where an e-bill service keeps the invoices it exchanged with the provider, by company and
    /// provider identifier, and the lock that lets one background request run per service.
    /// </summary>
    public interface IEBillServiceDataProtocol
    {
        bool IsInvoiceLocked(long invoiceId);

        string GetLastIdentifier(long invoiceID);

        EBillInvoice GetInvoice(long companyId, string identifier);

        /// <summary>
        /// The invoice saved under the identifier, 0 where there is none.
        /// </summary>
        long GetInvoiceIDByIdentifier(long companyId, string identifier);

        void SaveInvoice(EBillInvoice invoiceData);

        void UpdateInvoice(long companyId, string identifier, EBillInvoice newData);

        void UpdateStatus(long companyId, string identifier, InvoiceStatus newStatus);

        Dictionary<long, InvoiceStatus> GetLastInvoiceStatuses(long companyId, long[] invoiceIds);

        /// <summary>
        /// Takes the service lock; false when it is already taken.
        /// </summary>
        bool LockService(long ServiceLockId);

        void UnLockService(long ServiceLockId);
    }
}
