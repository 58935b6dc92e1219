/*
 * Creates and caches eBilling service objects per company and provider, and turns their
 * asynchronous completion events into user notifications. CreateEBillService reads the active
 * connector configuration from the database and picks the service class from the provider's
 * dimension code. It stores the service under a company-and-provider key and subscribes the upload
 * and status handlers. Failed, faulted or rejected invoices are reported to the employee
 * responsible for the sales document, while status-query errors go to the current user. When the
 * application's start item closes, the factory asks whether to cancel closing if any cached
 * service still has outgoing invoices or a connector is locked by this session.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Xml;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.Connectivity.eBilling;
using Nortavex.Connectivity.eBilling.Interfaces;
using Nortavex.Connectivity.eBilling.PostFinance;
using Nortavex.Connectivity.eBilling.SixPaynet;
using Nortavex.ObjectModel;
using Notification = OblaTec.BW2Browser.Tools.NotificationParameters;

namespace Nortavex.Business.eBilling
{
    [Obsolete("CR 41494")]
    public class PrimeEBillServiceFactory : IEBillServiceFactory
    {
        /// <summary>
        /// Cache keyed by company ID and lowercased provider code, such as "12_postfinance".
        /// Entries are only added and never removed, so each service lives as long as the factory.
        /// </summary>
        private Dictionary<string, EBillService> EBillServices { get; set; }
        private readonly Portal portal;
        private INotificationService notificationService;

        public PrimeEBillServiceFactory(Portal portal)
        {
            this.EBillServices = new Dictionary<string, EBillService>();
            // Hooks the closing of the application's start item so pending asynchronous requests
            // can hold it open; the handler sets the ref cancel flag.
            portal.Application.StartItem.Closing += WaitToFinishAllAsyncRequests;
            this.notificationService = ContainerFactory.GetItem<INotificationService>(null);
            this.portal = portal;
        }

        private bool IsAsyncRequestProcessing()
        {
            // With no services created there can be no outgoing requests, so the lock query is
            // skipped.
            if (EBillServices.Count == 0)
            {
                return false;
            }
            bool requestProcessing = false;

            foreach (EBillService service in EBillServices.Values)
            {
                requestProcessing = requestProcessing || service.NumberOfOutgoingInvoices > 0;
            }

            if (requestProcessing)
            {
                return requestProcessing;
            }

            // When no service reports outgoing invoices, a connector row locked under the current
            // session in tbw2ItemsLocks still counts as a running request. The session GUID has
            // its quotes doubled before it goes into the SQL text.
            var sessionGuid = portal.SessionGuid;
            requestProcessing = portal.GetTableNoCacheUpdate("SELECT [EBillServiceConnector_ID] FROM [terpEBillServiceConnectors] "
                  + "JOIN [tbw2ItemsLocks] ON [ItemLock_Item_ID] = [EBillServiceConnector_ID] and [ItemLock_Session_Guid] = '" + (sessionGuid ?? string.Empty).Replace("'", "''") + "'").RowCount > 0;

            return requestProcessing;
        }

        private void WaitToFinishAllAsyncRequests(BusinessItem sender, ref bool cancel)
        {
            if (this.IsAsyncRequestProcessing())
            {
                // The question defaults to No; only an explicit Yes cancels the closing, and any
                // other answer lets it proceed.
                var result = sender.Ask<IInteractive>(YesNoResult.No, "EBillInvoiceWaitToFinishAllAsyncRequestsMessage", "Prime", false, null, null);
                cancel = (result == YesNoResult.Yes);
            }
            else
            {
                cancel = false;
            }
        }

        public  void NotifyUserAboutInvoice(Int64 InvoiceID, string errorMessage)
        {
            try
            {
                EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, String.Format("Sending error notification (invoiceid={0})", InvoiceID));
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, errorMessage);

                // InvoiceID is matched against SalesDocument_ID, and the row's personnel column
                // names the employee who receives the notification.
                var dt = portal.GetTable(
                String.Format("SELECT SalesDocument_ID\r\n, SalesDocument_Personnel_ID, SalesDocument_Number\r\nFROM terpSalesDocuments\r\nWHERE SalesDocument_ID = {0}", InvoiceID));

                if (dt.RowCount > 0)
                {
                    var responsibleID = dt.GetValueAsInt64(0, "SalesDocument_Personnel_ID");
                    var number = dt.GetValueAsInt32(0, "SalesDocument_Number");

                    var subject = new LocalizableMessage("EBillInvoiceProcessingErrorSubject", "EBilling error");
                    var message = new LocalizableMessage("EBillInvoiceProcessingErrorText", "Invoice [{number}] (EBill invoiceID [{id}]) processing via E-Billing system terminated with error: [{details}]");
                    message.SetInt32("number", number);
                    message.SetInt64("id", InvoiceID);
                    message.SetString("details", errorMessage);

                    // The notification is addressed to the employee item and refers to the invoice
                    // item.
                    this.notificationService.TryCreateNotification(new ItemUniqueId(responsibleID, Constants.Organization.Objects.Employee.Id),
                        new Notification(new ItemUniqueId(InvoiceID, Constants.Sales.Objects.Invoice.Id), subject,  message));
                }
                else
                {
                    // A missing sales document only produces a trace entry; no notification is
                    // sent.
                    EBillService.ts.TraceEvent(TraceEventType.Error, 1, "Failed to notify user about E-Billing error: invoiceID={0}, errorMessage={1}", InvoiceID, errorMessage);
                }
            }
            catch (Exception ex)
            {
                // Every exception is caught and traced together with the original error text, so a
                // notification failure never reaches the caller or the completion handler.
                EBillService.ts.TraceEvent(TraceEventType.Error, 1, "Failed to notify user about E-Billing error: {0}", ex.Message);
                EBillService.ts.TraceEvent(TraceEventType.Error, 1, "EBilling error for invoiceId={0}: {1}", InvoiceID, errorMessage);
            }
        }

        public void NotifyUser(string errorMessage)
        {
            try
            {
                EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "Sending error notification : {0}", errorMessage);

                var subject = new LocalizableMessage("EBillInvoiceProcessingErrorSubject", "EBilling error");
                var message = new LocalizableMessage("EBillInvoiceUpdateErrorText", "Invoice statuses update operation terminated with error: [{details}]");
                message.SetString("details", errorMessage);

                // With no single invoice involved, the notification goes to the current user and
                // carries ItemUniqueId.Empty instead of an item reference.
                this.notificationService.TryCreateCurrentUserNotification(
                    new Notification(ItemUniqueId.Empty, subject, message));
            }
            catch (Exception ex)
            {
                EBillService.ts.TraceEvent(TraceEventType.Error, 1, "Failed to notify user about E-Billing error: {0}", ex.Message);
            }
        }

        private void OnUploadInvoiceCompleted(object sender, UploadInvoiceCompletedEventArgs e)
        {
            // A transport error takes precedence. Only when there is none is the returned status
            // checked, and statuses other than Faulted or Rejected produce no notification.
            if (e.Error != null)
            {
                NotifyUserAboutInvoice(e.InvoiceID, e.Error.Message);
            }
            else if (e.Result == InvoiceStatus.Faulted)
            {
                NotifyUserAboutInvoice(e.InvoiceID, "Faulted");
            }
            else if (e.Result == InvoiceStatus.Rejected)
            {
                NotifyUserAboutInvoice(e.InvoiceID, "Rejected");
            }
        }

        private void OnGetInvoiceStatusesCompleted(object sender, GetInvoiceStatusesCompletedEventArgs e)
        {
            if (e.Error == null)
            {
                if (e.Result != null)
                {
                    // Each entry maps an invoice ID to its status. One notification is sent per
                    // faulted or rejected invoice, and an empty or null result sends nothing.
                    foreach (var kvp in e.Result)
                    {
                        if (kvp.Value == InvoiceStatus.Faulted)
                        {
                            NotifyUserAboutInvoice(kvp.Key, "E-billing provider rejected the bill. Status: Faulted");
                        }
                        if (kvp.Value == InvoiceStatus.Rejected)
                        {
                            NotifyUserAboutInvoice(kvp.Key, "E-billing receiver rejected the bill");
                        }
                    }
                }
            }
            else
            {
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, "OnGetInvoiceStatusesAsync completed with error: {0}", e.Error.Message);
                // A failed status query is not tied to one invoice, so the current user is told
                // instead.
                NotifyUser(e.Error.Message);
            }
        }

		/// <summary>
		/// Builds and traces the exception but does not throw it; callers put throw around the
		/// call.
		/// </summary>
		private LocalizableException GetInvalidConfigurationException(string serviceName, string elementName)
		{
			LocalizableException e = new LocalizableException("EBillServiceInvalidConfiguration", "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
			e.LocalizableMessage.SetString("serviceName", serviceName);
			e.LocalizableMessage.SetString("elementName", elementName);
			EBillService.ts.TraceEvent(TraceEventType.Information, 0, e.Message);
			return e;
		}

        public EBillService CreateEBillService(Int64 Company_ID, Int64 provider_ID)
		{
			EBillService.ts.TraceEvent(TraceEventType.Information, 0, "Creating of EBillService started");
			EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "Creating of EBillService started (company_id={0}, provider_ID={1})", Company_ID, provider_ID);
			string configXML = null;
			Int64 eBillServiceConnectorID = 0;

			// Only an active connector whose company and service-type dimension both match is
			// read. The IDs are converted with CDBStr before being placed in the SQL text.
			var queries = new string[] { String.Format("SELECT [ExternalConnector_ConfigXML], [EBillServiceConnector_ID] FROM [terpExternalConnectors] INNER JOIN [terpEBillServiceConnectors] ON [EBillServiceConnector_ID] = [ExternalConnector_ID] "
			+ "WHERE [ExternalConnector_Active]=1 AND [EBillServiceConnector_Company_ID] = {0} AND [EBillServiceConnector_ServiceType_Dimension_ID] = {1}", 
																					BW2GlobalModule.CDBStr(Company_ID), BW2GlobalModule.CDBStr(provider_ID))};
            OblaTec.BW2Browser.Tools.Table dt = this.portal.GetTables(queries)[0];

			if (dt.RowCount > 0)
			{
				configXML = (string)dt.GetValue("ExternalConnector_ConfigXML");
				eBillServiceConnectorID = Convert.ToInt64(dt.GetValue("EBillServiceConnector_ID"));
			}
			else
			{
                // No matching active connector means the provider is not set up for the company,
                // so creation stops with a localized exception carrying both IDs.
                LocalizableException e = new LocalizableException("EBillServiceProviderNotConfiguredForCompany", "e-Billing service provider of type [{providerType:Medium}] is not configured for company [{company:Medium}]");
				e.LocalizableMessage.SetId("providerType", provider_ID);
				e.LocalizableMessage.SetId("company", Company_ID);
				EBillService.ts.TraceEvent(TraceEventType.Information, 0, e.Message);
				throw e;
			}
			// The provider's dimension code, lowercased with the invariant culture, both selects
			// the service class below and forms part of the cache key.
			string providerName = this.portal.Cache.GetItemText(Convert.ToInt32(provider_ID), "[{Dimension_Code}]").ToLower(CultureInfo.InvariantCulture);
			EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "Creating {0} service", providerName);
			XmlDocument doc = new XmlDocument();
			try
			{
				// The configuration is parsed before the cache lookup, so an unparsable
				// configuration raises the invalid-configuration exception even when a service for
				// this key is already cached.
				doc.LoadXml(configXML);
			}
			catch (Exception)
			{
				throw GetInvalidConfigurationException(providerName, "'ServiceDescription'");
			}

			string eBillKey = Convert.ToString(Company_ID) + "_" + providerName;
			// A cached service is returned as is, without checking whether its configuration or
			// connector ID has changed since it was created.
			if (this.EBillServices.ContainsKey(eBillKey))
			{
				EBillService.ts.TraceEvent(TraceEventType.Information, 0, "{0} service already exist, returning it as result", providerName);
				return this.EBillServices[eBillKey];
			}

			EBillService eBillService;
			// Each new service gets its own protocol and credentials provider, so the login dialog
			// result is kept per service.
			EBillPrimeProtocol eBillPrimeProtocol = new EBillPrimeProtocol();
			PrimeCredentialsProvider credentialsProvider = new PrimeCredentialsProvider(Company_ID, provider_ID);

			if (providerName == "sixpaynet")
			{
				eBillService = new SixPaynetService(eBillPrimeProtocol, credentialsProvider, new SixPaynetXMLGenerator(), doc, Company_ID, eBillServiceConnectorID);
			}
			else if (providerName == "postfinance")
			{
				eBillService = new PostFinanceService(eBillPrimeProtocol, credentialsProvider, new PostFinanceXMLGenerator(), doc, Company_ID, eBillServiceConnectorID);
			}
			else if (providerName == "mock")
			{
				// For the mock provider, the generator attribute of the first ServiceDescription
				// element chooses which XML generator the MockService uses. A missing attribute
				// raises an exception that is turned into the invalid-configuration exception.
				XmlNode node = doc.GetElementsByTagName("ServiceDescription")[0];
				if (node == null)
				{
					throw GetInvalidConfigurationException("Mock", "'ServiceDescription'");
				}
				string m_providerName;
				try
				{
					m_providerName = node.Attributes.GetNamedItem("generator").InnerText.ToLower(CultureInfo.InvariantCulture);
				}
				catch (Exception)
				{
					throw GetInvalidConfigurationException("Mock", "'ServiceDescription->Generator'");
				}
				if (m_providerName == "sixpaynet")
				{
					eBillService = new MockService(eBillPrimeProtocol, credentialsProvider, new SixPaynetXMLGenerator(), doc, Company_ID, eBillServiceConnectorID);
				}
				else if (m_providerName == "postfinance")
				{
					eBillService = new MockService(eBillPrimeProtocol, credentialsProvider, new PostFinanceXMLGenerator(), doc, Company_ID, eBillServiceConnectorID);
				}
				else
				{
					throw GetInvalidConfigurationException("Mock", "'ServiceDescription->Generator'");
				}
			}
			else
			{
				// Codes other than sixpaynet, postfinance and mock are rejected before anything is
				// cached.
				throw new BW2Exception("Unknown service provider name");
			}
			// Handlers are attached only here, right after caching, so a cached service returned
			// earlier is never subscribed twice.
			this.EBillServices.Add(eBillKey, eBillService);
			eBillService.UploadInvoiceCompleted += new EventHandler<UploadInvoiceCompletedEventArgs>(this.OnUploadInvoiceCompleted);
			eBillService.GetInvoiceStatusesCompleted += new EventHandler<GetInvoiceStatusesCompletedEventArgs>(this.OnGetInvoiceStatusesCompleted);
			EBillService.ts.TraceEvent(TraceEventType.Information, 0, "{0} service succesfully created", providerName);
			return eBillService;
		}
    }
}
