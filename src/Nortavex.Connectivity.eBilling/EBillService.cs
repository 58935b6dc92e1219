using System;
using System.Collections.Generic;
using System.ComponentModel;
using Nortavex.Connectivity.eBilling.Interfaces;
using System.Diagnostics;

namespace Nortavex.Connectivity.eBilling
{
    /// <summary>
    /// Asynchronous arguments
    /// </summary>
    [Obsolete("CR 41494")]
    public class UploadInvoiceCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
    {
        private InvoiceStatus result;
        private long invoiceID;

        internal UploadInvoiceCompletedEventArgs(InvoiceStatus result, long invoiceID, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.result = result;
            this.invoiceID = invoiceID;
        }

        public InvoiceStatus Result
        {
            get { return this.result; }
        }

        public long InvoiceID
        {
            get { return this.invoiceID; }
        }
    }

    /// <summary>
    /// Asynchronous arguments
    /// </summary>
    [Obsolete("CR 41494")]
    public class GetInvoiceStatusesCompletedEventArgs : AsyncCompletedEventArgs
    {
        private Dictionary<long, InvoiceStatus> result;

        internal GetInvoiceStatusesCompletedEventArgs(Dictionary<long, InvoiceStatus> result, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.result = result;
        }

        public Dictionary<long, InvoiceStatus> Result
        {
            get { return this.result; }
        }
    }

    /// <summary>
    /// Aggregate class for taking all invoice data together for the request of the eb service provider
    /// </summary>
    [Obsolete("CR 41494")]
    public class EBillInvoice
    {
        public string identifier;
        public long invoiceID;
        public InvoiceStatus status;
        public byte[] data;
        public byte[] responseData;
        public DateTime ResponseDatetime;
        public DateTime datetime;
        public long companyId;

        /// <summary>
        /// Rebuilds the invoice timestamp from stored ticks. The DateTimeKind stays Unspecified, so
        /// callers must know which clock the ticks came from.
        /// </summary>
        public EBillInvoice(long ticks)
        {
            datetime = new DateTime(ticks);
        }

        /// <summary>
        /// Stamps the invoice with the local clock at creation.
        /// </summary>
        public EBillInvoice()
        {
            datetime = new DateTime(DateTime.Now.Ticks);
        }
    }

    /// <summary>
    /// Class of exceptions arised while invoice will be sent to eb service provider or the status updated
    /// </summary>
    [Obsolete("CR 41494")]
    public class EBillerException : System.Exception
    {
        public EBillerException(string message) : base(message) { }
    }

    [Obsolete("CR 41494")]
    public abstract class EBillService
    {
        public static TraceSource ts = new TraceSource("Business.Logistics.eBilling");

        /// <summary>
        /// Occurs when invoice upload operation is completed.
        /// </summary>
        public event EventHandler<UploadInvoiceCompletedEventArgs> UploadInvoiceCompleted;
        /// <summary>
        /// Occurs when invoices update operation is completed.
        /// </summary>
        public event AsyncCompletedEventHandler UpdateAllInvoicesCompleted;
        /// <summary>
        /// Occurs when invoices statuses retrieving operation is completed.
        /// </summary>
        public event EventHandler<GetInvoiceStatusesCompletedEventArgs> GetInvoiceStatusesCompleted;

        protected IEBillServiceDataProtocol m_dataProtocol;
        protected ICredentialsProvider m_provider;
        protected IEBillInvoiceXMLGenerator m_generator;
        protected long m_CompanyId;
        protected long m_ServiceLockId;

        /// <summary>
        /// Counts uploads started through UploadInvoiceAsync whose completion has not been reported
        /// yet. It goes up before sending and comes down in OnUploadInvoiceOpertionCompleted or in
        /// the catch there, so each increment must end in exactly one of those two places.
        /// </summary>
        private int m_invoiceOutgoingNumber;
        public int NumberOfOutgoingInvoices
        {
            get { return m_invoiceOutgoingNumber; }
            protected set { m_invoiceOutgoingNumber = value; }
        }

        #region .ctor

        public EBillService(IEBillServiceDataProtocol protocol, ICredentialsProvider provider, IEBillInvoiceXMLGenerator generator, long CompanyId, long ServiceLockId)
        {
            m_CompanyId = CompanyId;
            m_dataProtocol = protocol;
            m_provider = provider;
            m_generator = generator;
            m_ServiceLockId = ServiceLockId;
            m_invoiceOutgoingNumber = 0;
        }
        #endregion .ctor

        #region public

        /// <summary>
        /// Upload invoice data to the service provider
        /// </summary>
        /// <param name="invoiceID"></param>
        public void UploadInvoice(long invoiceID)
        {
            SendInvoice(invoiceID);
        }

        /// <summary>
        /// Asynchronous upload invoice data to the service provider
        /// </summary>
        /// <param name="invoiceID"></param>
        public void UploadInvoiceAsync(long invoiceID)
        {
            ts.TraceEvent(TraceEventType.Information, 0, "Started asyncronyous invoice (id={0}) uploading", invoiceID);
            if (m_dataProtocol.IsInvoiceLocked(invoiceID))
            {
                // The increment comes before the send because a subclass may raise the completion
                // event, which decrements, before SendInvoiceAsync returns.
                NumberOfOutgoingInvoices++;
                try
                {
                    SendInvoiceAsync(invoiceID);
                }
                catch (Exception ex)
                {
                    // Undoes the increment when no completion event will come to balance it.
                    NumberOfOutgoingInvoices--;
                    throw ex;
                }
            }
            else
            {
                throw new LocalizableException("ItemLocked", "The item is already locked");
            }
        }

        /// <summary>
        /// Send request to update all outgoing invoices
        /// </summary>
        public abstract void UpdateAllInvoices();

        /// <summary>
        /// Get for the specified invoice status
        /// </summary>
        /// <param name="invoiceID"></param>
        public InvoiceStatus GetStatus(long invoiceID)
        {
            // The status is looked up by the provider identifier of the invoice's latest upload,
            // not by the invoice ID.
            return GetInvoiceStatus(m_dataProtocol.GetLastIdentifier(invoiceID));
        }

        /// <summary>
        /// send asynchronous request to update all outgoing invoices
        /// </summary>
        public abstract void UpdateAllInvoicesAsync();

        /// <summary>
        /// Get for the specified invoices statuses
        /// </summary>
        /// <param name="invoiceIDs"></param>
        /// <returns></returns>
        public abstract Dictionary<long, InvoiceStatus> GetInvoiceStatuses(long[] invoiceIDs);

        /// <summary>
        /// Get for the specified invoices statuses
        /// </summary>
        /// <param name="invoiceIDs"></param>
        public abstract void GetInvoiceStatusesAsync(long[] invoiceIDs);
        #endregion public

        #region protected
        /// <summary>
        /// Upload invoice data to the service provider
        /// </summary>
        /// <returns>Returns the result of invoice uploading</returns>
        protected abstract InvoiceStatus SendInvoice(long invoiceID);

        /// <summary>
        /// Asynchronous upload invoice data to the service provider
        /// </summary>
        /// <returns>Returns the result of invoice uploading</returns>
        protected abstract InvoiceStatus SendInvoiceAsync(long invoiceID);

        /// <summary>
        /// Get the status of the specified invoice
        /// </summary>
        /// <returns>Returns the invoice status</returns>
        protected abstract InvoiceStatus GetInvoiceStatus(string identifier);

        /// <summary>
        /// Get the content of the specified invoice
        /// </summary>
        protected abstract EBillInvoice GetInvoiceContent(string identifier);

        /// <summary>
        /// Returns the exception without throwing it, so the caller decides where to throw. It is
        /// traced at creation even if it is never thrown.
        /// </summary>
        protected LocalizableException GetAsyncActionAlreadyExecutedException()
        {
            LocalizableException ex = new LocalizableException("EBillServiceAlreadyAsyncAction", "This action already in progress. You can not run multiple actions in one time");
            ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
            return ex;
        }

        protected LocalizableException GetInvalidConfigurationException(string serviceName, string elementName)
        {
            // The {serviceName} and {elementName} placeholders are literal text here. They are
            // filled only by the SetString calls below.
            LocalizableException ex = new LocalizableException("EBillServiceInvalidConfiguration", "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
            ex.LocalizableMessage.SetString("serviceName", serviceName);
            ex.LocalizableMessage.SetString("elementName", elementName);
            ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
            return ex;
        }

        protected Dictionary<long, InvoiceStatus> GetStatusesDictionary(long[] invoiceIDs)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "Generating statuses dictionary");
            // A null ID array gives a null result rather than an empty dictionary, and the data
            // protocol is not queried.
            if (invoiceIDs == null)
                return null;
            return m_dataProtocol.GetLastInvoiceStatuses(m_CompanyId, invoiceIDs);
        }

        /// <summary>
        /// Raises the UploadInvoiceCompleted event
        /// </summary>
        /// <param name="sender">Source object which raises the event</param>
        /// <param name="e">Event data.</param>
        protected virtual void OnUploadInvoiceOpertionCompleted(object sender, UploadInvoiceCompletedEventArgs e)
        {
            ts.TraceEvent(TraceEventType.Information, 0, "Asyncronyous invoice (id={0}) uploading finished", e.InvoiceID);
            NumberOfOutgoingInvoices--;
            // The handler is copied to a local first so that a subscriber leaving between the null
            // check and the call does not cause a NullReferenceException.
            EventHandler<UploadInvoiceCompletedEventArgs> handler = this.UploadInvoiceCompleted;
            if (handler != null)
            {
                handler(sender, e);
            }
        }

        /// <summary>
        /// Raises the UpdateAllInvoicesCompleted event
        /// </summary>
        /// <param name="sender">Source object which raises the event</param>
        /// <param name="e">Event data.</param>
        protected virtual void OnUpdateAllInvoicesOperationCompleted(object sender, AsyncCompletedEventArgs e)
        {
            // The handler is copied first so the null check and the call see the same delegate.
            AsyncCompletedEventHandler handler = this.UpdateAllInvoicesCompleted;
            ts.TraceEvent(TraceEventType.Verbose, 0, "Raising UpdateAllInvoicesCompleted event handlers");
            if (handler != null)
            {
                handler(sender, e);
            }
        }

        /// <summary>
        /// Raises the GetInvoiceStatusesCompleted event
        /// </summary>
        /// <param name="sender">Source object which raises the event</param>
        /// <param name="e">Event data.</param>
        protected virtual void OnGetInvoiceStatusesOperationCompleted(object sender, GetInvoiceStatusesCompletedEventArgs e)
        {
            // The handler is copied first so the null check and the call see the same delegate.
            EventHandler<GetInvoiceStatusesCompletedEventArgs> handler = this.GetInvoiceStatusesCompleted;
            ts.TraceEvent(TraceEventType.Verbose, 0, "Raising GetInvoiceStatusesCompleted event handlers");
            if (handler != null)
            {
                handler(sender, e);
            }
        }

        #endregion protected
    }
}
