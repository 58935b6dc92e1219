/*
 * Turns one sales invoice into an e-bill XML document with root XML-FSCM-INVOICE-2003A and returns
 * it as bytes. GetInvoiceXML first loads the invoice together with its payer account and payment
 * condition. It then sends one batch of three queries: the sending company's bank and address
 * data, the configuration of an active e-bill connector, and the line items with their tax rates.
 * Debtor status, a configured connector, line items, a BillerID in the connector XML and the due
 * date are all checked before any XML is built; only the positive-total check runs later, inside
 * the summary builder. The private builders each create a subtree from the same XmlDocument, and
 * the caller attaches it: interchange envelope, header with biller and payer, and summary with
 * totals, tax groups, payment terms and the invoice report.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex;
using Nortavex.Connectivity.eBilling;
using Nortavex.Connectivity.eBilling.Interfaces;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

#endregion

namespace Nortavex.Business.eBilling
{
    [Obsolete("CR 41494")]
    internal class SixPaynetXMLGenerator : IEBillInvoiceXMLGenerator
    {
        /// <summary>
        /// Columns of the first, single-invoice query: document header values, the payer's e-bill
        /// provider type and receiver ID, and the discount terms from the payment condition.
        /// GetValue calls elsewhere use these names without the brackets.
        /// </summary>
        private readonly string[] invoiceDataFields =
        {
            "[SalesDocument_Status_Dimension_ID]", "[SalesDocument_Language_Dimension_ID]", "[SalesDocument_Company_ID]",
            "[SalesDocument_Date]", "[SalesDocument_YourReference]", "[SalesDocument_YourDate]",
            "[SalesDocument_AdditionalReference]", "[SalesDocument_ID]", "[SalesDocument_AmountTotal]",
            "[SalesDocument_AmountTax]", "[SalesDocument_DateDue]", "[Account_EBillProvider_Dimension_ID]",
            "[Account_EBillProvider_Receiver]", "[PaymentCondition_DiscountPercent]", "[PaymentCondition_DiscountDays]"
        };

        /// <summary>
        /// Address columns added to both the invoice query (payer account) and the sender query
        /// (company account). Because both tables have the same column names, GetNameAddressNode
        /// can build the address from either table.
        /// </summary>
        private readonly string[] accountAddressFields =
        {
            "[Account_IsIndividualAccount]", "[Account_LastName]", "[Account_Street]", "[Account_City]", "[Account_State]",
            "[Account_PostalCode]", "[Account_State]", "[Account_Country_Dimension_ID]"
        };

        /// <summary>
        /// Sender columns taken from the company's sales bank account. GetHeaderNode reads them for
        /// Tax-No, the ISR reference and BANK-INFO.
        /// </summary>
        private readonly string[] senderCompanyFields =
        {
            "[Company_VATNumber]",
            "[BankAccount_DepSlipNumber1]",
            "[BankAccount_Number]",
            "[BankAccount_BankIdentifierCode]",
            "[BankAccount_IBAN]"
        };

        /// <summary>
        /// Line-item values that GetSummaryNode groups by tax code. Taxcode_Percent comes from the
        /// joined tax code row.
        /// </summary>
        private readonly string[] lineItemFields =
        {
            "[SalesDocumentItem_Amount]",
            "[SalesDocumentItem_AmountTax]",
            "[SalesDocumentItem_Taxcode_ID]",
            "[Taxcode_Percent]"
        };

        /// <summary>
        /// InvoiceID selects the sales document. identifier becomes IC-Ref, and with a "WO-" prefix
        /// it also becomes the message and invoice reference number. Each failed check throws, so
        /// no partial output is ever returned.
        /// </summary>
        public byte[] GetInvoiceXML(long InvoiceID, string identifier)
        {
            EBillService.ts.TraceEvent(TraceEventType.Verbose, 0,
                "Started InvoiceXML generation for PF invoice={0} with identifier='{1}'. Collecting data now",
                InvoiceID, identifier);

            // Get invoice data table
            StringBuilder text = new StringBuilder();
            // Reads invoice, payer-account and payment-condition columns as one row. Because of
            // the inner join on terpAccounts, an invoice without an account row returns no result.
            text.Append("SELECT " + string.Join(", ", invoiceDataFields) + ", " +
                        string.Join(", ", accountAddressFields));
            text.Append(" FROM [terpSalesDocuments] INNER JOIN [terpAccounts] ON [Account_ID] = [SalesDocument_Account_ID] ");
            // The left join still returns a row when the invoice has no payment condition; the
            // discount columns are then NULL.
            text.Append("LEFT OUTER JOIN [terpPaymentConditions] ON [PaymentCondition_ID] = [SalesDocument_PaymentCondition_ID] ");
            text.Append("WHERE [SalesDocument_ID] = " + BW2GlobalModule.CDBStr(InvoiceID));

            // Get invoice table
            Table invoiceAndReceiverTable = Portal.CurrentInstance.GetTable(text.ToString());

            // No row means either the ID does not exist or the invoice has no matching account
            // row.
            if (invoiceAndReceiverTable.RowCount == 0)
            {
                throw new BW2Exception("There is no invoice with such Invoice_ID");
            }

            // Only invoices in debtor status may be sent as an e-bill; the status is read from row
            // 0.
            if (Convert.ToInt64(invoiceAndReceiverTable.GetValue(0, "SalesDocument_Status_Dimension_ID")) !=
                DocumentBase.DocumentStatus.ID.InDebtor)
            {
                throw new BW2Exception("Invoice must have status [Debtor] in order to be sent as an e-Bill");
            }

            var languageNo = Convert.ToInt64(invoiceAndReceiverTable.GetValue("SalesDocument_Language_Dimension_ID"));
            // The language dimension's name text is parsed as an integer. That number is used
            // later as the language for cache lookups such as the country code. A non-numeric name
            // throws a FormatException here.
            int intLanguageNo = Convert.ToInt32(
                Portal.CurrentInstance.Cache.GetItemText(Convert.ToInt32(languageNo), "[{Dimension_Name}]"));

            // Converted to a database literal string because it is concatenated into two of the
            // batch queries below.
            string senderCompanyId =
                BW2GlobalModule.CDBStr(invoiceAndReceiverTable.GetValue("SalesDocument_Company_ID"));

            // Get batch of necessary queries
            string[] batchqueries = new string[3];

            text.Clear();
            // Query 0 reads the sender's VAT number and sales bank account, plus the address of
            // the company's own account. This lets the biller address use the same column set as
            // the payer's.
            text.Append("SELECT " + string.Join(", ", this.senderCompanyFields) + ", " + 
                        string.Join(", ", this.accountAddressFields));
            text.Append(" FROM [terpCompanies] INNER JOIN [terpAccounts] ON [Company_Account_ID] = [Account_ID] ");
            text.Append("INNER JOIN [terpBankAccounts] ON [BankAccount_ID] = [Company_Sales_BankAccount_ID] WHERE [Company_ID] = ");
            text.Append(senderCompanyId);
            batchqueries[0] = text.ToString();
            text.Clear();
            
            // Query 1 reads the configuration XML of an active e-bill connector for this company
            // whose service type matches the payer's e-bill provider type.
            text.Append("SELECT [ExternalConnector_ConfigXML] FROM [terpExternalConnectors] ");
            text.Append("INNER JOIN [terpEBillServiceConnectors] ON [EBillServiceConnector_ID] = [ExternalConnector_ID] ");
            text.Append("WHERE [ExternalConnector_Active]=1 AND [EBillServiceConnector_Company_ID] = ");
            text.Append(senderCompanyId);
            text.Append(" AND [EBillServiceConnector_ServiceType_Dimension_ID] = ");
            text.Append(BW2GlobalModule.CDBStr(
                invoiceAndReceiverTable.GetValue("Account_EBillProvider_Dimension_ID")));
            batchqueries[1] = text.ToString();
            text.Clear();

            // Query 2 reads every line item of the invoice together with its tax code percentage.
            text.Append("SELECT " + string.Join(", ", this.lineItemFields));
            text.Append(" FROM [terpSalesDocumentsItems] INNET JOIN [terpTaxcodes] ON [Taxcode_ID] = [SalesDocumentItem_Taxcode_ID] ");
            text.Append("WHERE [SalesDocumentItem_SalesDocument_ID] = ");
            text.Append(InvoiceID);
            batchqueries[2] = text.ToString();

            // The queries are sent as one batch, and the result tables are read by the same
            // indexes as batchqueries.
            Table[] tables = Portal.CurrentInstance.GetTables(batchqueries);

            // Get receiver company table
            Table senderDataTable = tables[0];
            Table eBillProviderDataTable = tables[1];
            Table lineItemsTable = tables[2];

            // Check would-be sender company
            if (senderDataTable.RowCount == 0)
            {
                throw new BW2Exception("Sender company data is invalid");
            }

            // Check would-be biller
            if (eBillProviderDataTable.RowCount == 0)
            {
                // The provider type and company are placed into the message as IDs. The (long)
                // casts unbox the value, so each cell must hold a boxed long.
                LocalizableException ex =
                    new LocalizableException("EBillServiceProviderNotConfiguredForCompany",
                        "e-Billing service provider of type [{providerType:Medium}] is not configured for company [{company:Medium}]");
                ex.LocalizableMessage.SetId("providerType",
                    (long) invoiceAndReceiverTable.GetValue("Account_EBillProvider_Dimension_ID"));
                ex.LocalizableMessage.SetId("company",
                    (long) invoiceAndReceiverTable.GetValue("SalesDocument_Company_ID"));
                // Each localized failure is traced at Information level before it is thrown, so a
                // rejected invoice leaves a trace entry.
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            // Line items
            if (lineItemsTable.RowCount == 0)
            {
                LocalizableException ex =
                    new LocalizableException("EBillServiceNoLineItemsInInvoice", "There is no line items in such invoice");
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "Collecting necessary data complete");

            // Get configuration
            string config = (string) eBillProviderDataTable.GetValue("ExternalConnector_ConfigXML");
            XmlDocument configDoc = new XmlDocument();
            // LoadXml sits outside the try below, so malformed configuration XML surfaces as an
            // XmlException and not as the localized configuration error.
            configDoc.LoadXml(config);

            string pid = null;

            try
            {
                // If the Credentials element is missing, Item(0) returns null; if the BillerID
                // attribute is missing, the indexer returns null. In both cases the resulting
                // exception is caught and rethrown as the localized configuration error. The
                // BillerID becomes the sender Pid and the biller PARTY-ID.
                pid = configDoc.GetElementsByTagName("Credentials")
                    .Item(0).Attributes["BillerID"].Value;
            }
            catch (Exception)
            {
                LocalizableException ex =
                    new LocalizableException("EBillServiceInvalidConfiguration",
                        "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
                ex.LocalizableMessage.SetString("serviceName", "SixPaynet");
                ex.LocalizableMessage.SetString("elementName", "'Credentials->BillerID'");
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            // This is the last precondition. The rule itself lives in the shared utility; the
            // message says the due date must lie in the future.
            if (!EBillXmlGeneratorUtils.IsDateDueValid(
                (DateTime)invoiceAndReceiverTable.GetValue("SalesDocument_DateDue")))
            {
                LocalizableException ex =
                    new LocalizableException("EBillServiceInvalidDateDue",
                        "Date due until field must be in the future");
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            // XML generation
            EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "Started to create XML");

            XmlDocument document = new XmlDocument();
            document.CreateXmlDeclaration("1.0", "UTF-8", null);
            // The root element's children are INTERCHANGE and then INVOICE, in that order.
            XmlNode rootElement = document.CreateElement("XML-FSCM-INVOICE-2003A");
            document.AppendChild(rootElement);

            rootElement.AppendChild(GetInterchange(document, invoiceAndReceiverTable, identifier, pid));

            XmlNode invoiceNode = document.CreateElement("INVOICE");
            XmlAttribute invoiceType = document.CreateAttribute("Type");
            invoiceType.Value = "EFD";
            invoiceNode.Attributes.Append(invoiceType);
            // Inside INVOICE the order is HEADER, an empty LINE-ITEM element, then SUMMARY. Line
            // items appear only as the per-tax-code groups in SUMMARY.
            invoiceNode.AppendChild(GetHeaderNode(document, identifier, invoiceAndReceiverTable, senderDataTable, pid, intLanguageNo));
            invoiceNode.AppendChild(document.CreateElement("LINE-ITEM"));
            // GetSummaryNode can still throw when the total is not positive, so validation is not
            // finished until this call returns.
            invoiceNode.AppendChild(GetSummaryNode(document, invoiceAndReceiverTable, lineItemsTable));
            rootElement.AppendChild(invoiceNode);

            EBillService.ts.TraceEvent(TraceEventType.Verbose, 0, "XML generation complete");

            return EBillXmlGeneratorUtils.GetXmlDocumentBytes(document);
        }

        /// <summary>
        /// Builds the envelope naming both parties. The IC-SENDER Pid is the configured BillerID,
        /// the IC-RECEIVER Pid is the payer account's e-bill receiver ID, and IC-Ref is the
        /// caller's identifier. The same two IDs appear again as PARTY-ID under BILLER and PAYER.
        /// </summary>
        private XmlNode GetInterchange(XmlDocument document, Table ReceiverData, string identifier, string pid)
        {
            XmlElement interchange = document.CreateElement("INTERCHANGE");

            // Create sender
            XmlNode sender = document.CreateElement("IC-SENDER");
            interchange.AppendChild(sender);
            XmlNode pidSender = document.CreateElement("Pid");
            pidSender.InnerText = pid;
            sender.AppendChild(pidSender);

            // Create receiver
            XmlNode receiver = document.CreateElement("IC-RECEIVER");
            interchange.AppendChild(receiver);
            XmlNode pidReceiver = document.CreateElement("Pid");
            pidReceiver.InnerText = (string)ReceiverData.GetValue("Account_EBillProvider_Receiver");
            receiver.AppendChild(pidReceiver);

            // Create IC-Ref
            XmlNode IC_Ref = document.CreateElement("IC-Ref");
            IC_Ref.InnerText = identifier;
            interchange.AppendChild(IC_Ref);

            return interchange;
        }

        /// <summary>
        /// Writes a Date element with Format="CCYYMMDD". The text is a four-digit year, two-digit
        /// month and two-digit day with no separators, and the time part is dropped.
        /// </summary>
        private XmlNode GetDateNode(XmlDocument document, DateTime date)
        {
            XmlElement node = document.CreateElement("Date");
            XmlAttribute date_format = document.CreateAttribute("Format");
            date_format.Value = "CCYYMMDD";
            node.Attributes.Append(date_format);
            node.InnerText = date.ToString("yyyyMMdd");

            return node;
        }

        /// <summary>
        /// Pairs a reference number with its date. Used for MESSAGE-REFERENCE, INVOICE-REFERENCE
        /// and the optional ORDER reference.
        /// </summary>
        private XmlNode GetReferenceDateNode(XmlDocument document, DateTime date, string reference_no)
        {
            XmlElement reference_date = document.CreateElement("REFERENCE-DATE");
            XmlNode PRINT_NO = document.CreateElement("Reference-No");
            PRINT_NO.InnerText = reference_no;
            reference_date.AppendChild(PRINT_NO);
            reference_date.AppendChild(GetDateNode(document, date));

            return reference_date;
        }

        /// <summary>
        /// Builds NAME-ADDRESS for either party from the shared address columns. Name, city and
        /// postal code are required; if one is empty, the utility's null-or-empty exception is
        /// thrown. Street, state and country are written only when present. Element order is NAME,
        /// STREET, City, State, Zip, Country.
        /// </summary>
        private XmlNode GetNameAddressNode(XmlDocument document, Table dataTable, int languageNo)
        {
            XmlNode name_address = document.CreateElement("NAME-ADDRESS");
            XmlAttribute format = document.CreateAttribute("Format");
            // Individual accounts are tagged PRV and all other accounts COM. The cast requires the
            // cell to hold a boolean.
            if ((bool)dataTable.GetValue("Account_IsIndividualAccount"))
            {
                format.Value = "PRV";
            }
            else
            {
                format.Value = "COM";
            }
            name_address.Attributes.Append(format);

            XmlNode NAME = document.CreateElement("NAME");
            XmlNode line35 = document.CreateElement("Line-35");
            if (!string.IsNullOrEmpty((string)dataTable.GetValue("Account_LastName")))
            {
                line35.InnerText = (string)dataTable.GetValue("Account_LastName");
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("Account_LastName");
            }
            NAME.AppendChild(line35);
            name_address.AppendChild(NAME);

            if (!string.IsNullOrEmpty((string)dataTable.GetValue("Account_Street")))
            {
                NAME = document.CreateElement("STREET");
                line35 = document.CreateElement("Line-35");
                line35.InnerText = (string)dataTable.GetValue("Account_Street");
                NAME.AppendChild(line35);
                name_address.AppendChild(NAME);
            }

            // The same variable is reused for City, State, Zip and Country. These elements sit
            // directly under NAME-ADDRESS, without a Line-35 wrapper.
            line35 = document.CreateElement("City");
            if (!string.IsNullOrEmpty((string)dataTable.GetValue("Account_City")))
            {
                line35.InnerText = (string)dataTable.GetValue("Account_City");
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("Account_City");
            }
            name_address.AppendChild(line35);

            if (!string.IsNullOrEmpty((string)dataTable.GetValue("Account_State")))
            {
                line35 = document.CreateElement("State");
                line35.InnerText = (string)dataTable.GetValue("Account_State");
                name_address.AppendChild(line35);
            }

            line35 = document.CreateElement("Zip");
            if (!string.IsNullOrEmpty((string)dataTable.GetValue("Account_PostalCode")))
            {
                line35.InnerText = (string)dataTable.GetValue("Account_PostalCode");
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("Account_PostalCode");
            }
            name_address.AppendChild(line35);

            // A country dimension ID of 0 means no country is set. Otherwise the dimension's code
            // text, looked up in the invoice language, is written.
            if (Convert.ToInt64(dataTable.GetValue("Account_Country_Dimension_ID")) != 0)
            {
                line35 = document.CreateElement("Country");
                line35.InnerText = Portal.CurrentInstance.Cache.GetItemText(languageNo,
                    Convert.ToInt64(dataTable.GetValue("Account_Country_Dimension_ID")), "[{Dimension_Code}]");
                name_address.AppendChild(line35);
            }

            return name_address;
        }

        /// <summary>
        /// Builds HEADER: function flags, a message reference stamped with the current time, the
        /// print date, the references, then BILLER and PAYER. billerData is the sender-company
        /// table; invoiceAndReceiverData is the invoice table, which also holds the payer's
        /// address.
        /// </summary>
        private XmlNode GetHeaderNode(XmlDocument document, string identifier, Table invoiceAndReceiverData, Table billerData, string pid, int languageNo)
        {
            XmlElement header = document.CreateElement("HEADER");

            XmlNode funcFlags = document.CreateElement("FUNCTION-FLAGS");
            funcFlags.AppendChild(document.CreateElement("Confirmation-Flag"));
            header.AppendChild(funcFlags);
            XmlNode messRef = document.CreateElement("MESSAGE-REFERENCE");
            // The message reference uses the generation time, while the invoice reference below
            // uses the document date. Both carry the number "WO-" plus identifier.
            messRef.AppendChild(this.GetReferenceDateNode(document, DateTime.Now, "WO-" + identifier));
            header.AppendChild(messRef);
            XmlNode printDate = document.CreateElement("PRINT-DATE");
            printDate.AppendChild(
                this.GetDateNode(document, (DateTime)invoiceAndReceiverData.GetValue("SalesDocument_Date")));
            header.AppendChild(printDate);

            // Create reference nodes
            XmlNode reference = document.CreateElement("REFERENCE");

            XmlNode invoiceReference = document.CreateElement("INVOICE-REFERENCE");
            invoiceReference.AppendChild(this.GetReferenceDateNode(document,
                (DateTime)invoiceAndReceiverData.GetValue("SalesDocument_Date"), "WO-" + identifier));
            header.AppendChild(invoiceReference);
            // An XmlNode has only one parent, so this append moves INVOICE-REFERENCE out of HEADER
            // and into REFERENCE. REFERENCE is appended to HEADER further down.
            reference.AppendChild(invoiceReference);

            string yourReference = (string)invoiceAndReceiverData.GetValue("SalesDocument_YourReference");
            DateTime yourDate = (DateTime)invoiceAndReceiverData.GetValue("SalesDocument_YourDate");

            // The ORDER reference is written only when the customer's reference is filled.
            if (!string.IsNullOrEmpty(yourReference))
            {
                XmlNode orderReference = document.CreateElement("ORDER");
                orderReference.AppendChild(this.GetReferenceDateNode(document, yourDate, yourReference));
                reference.AppendChild(orderReference);
            }

            header.AppendChild(reference);

            // Create biller data nodes
            XmlNode biller = document.CreateElement("BILLER");
            XmlNode subnode = document.CreateElement("Tax-No");
            subnode.InnerText = (string)billerData.GetValue("Company_VATNumber");
            biller.AppendChild(subnode);

            subnode = document.CreateElement("Doc-Reference");
            XmlAttribute docType = document.CreateAttribute("Type");
            docType.Value = "ESR-NEU";
            var esrSlipNumber = (string)billerData.GetValue("BankAccount_DepSlipNumber1");

            string sReference = (string) invoiceAndReceiverData.GetValue("SalesDocument_AdditionalReference");
            long docId = Convert.ToInt64(invoiceAndReceiverData.GetValue("SalesDocument_ID"));


            // The ISR slip number of the sales bank account is required, because the Doc-Reference
            // text is built from it.
            if (string.IsNullOrEmpty(esrSlipNumber))
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Bank Account ISR number'");
            }

            // The reference text comes from IsrFormatHelper, which receives the slip number, the
            // invoice's additional reference and the document ID.
            subnode.InnerText = IsrFormatHelper.GetIsrCode(esrSlipNumber, sReference, docId);
            biller.AppendChild(subnode);
            // The biller's PARTY-ID repeats the configured BillerID that is used as the IC-SENDER
            // Pid.
            biller.AppendChild(GetPidNode(document, pid));
            biller.AppendChild(GetNameAddressNode(document, billerData, languageNo));

            var accountNumber = (string)billerData.GetValue("BankAccount_Number");
            var bic = (string)billerData.GetValue("BankAccount_BankIdentifierCode");
            // depSlip reads the same column that was required above. So once execution gets here,
            // the Esr fallback always has a value, and whether BANK-INFO is written depends only
            // on the account number being filled.
            var depSlip = (string)billerData.GetValue("BankAccount_DepSlipNumber1");
            var ibanNumber = (string)billerData.GetValue("BankAccount_IBAN");

            if (!string.IsNullOrEmpty(accountNumber))
            {
                if (!string.IsNullOrEmpty(bic) || !string.IsNullOrEmpty(ibanNumber) ||
                    !string.IsNullOrEmpty(depSlip))
                {
                    XmlNode bankInfo = document.CreateElement("BANK-INFO");
                    subnode = document.CreateElement("Acct-No");
                    subnode.InnerText = accountNumber;
                    bankInfo.AppendChild(subnode);

                    subnode = document.CreateElement("BankId");
                    docType = document.CreateAttribute("Type");
                    // BankId takes the first filled value in the order BIC, IBAN, slip number, and
                    // sets Type to Bic, Iban or Esr to match. The Country attribute is always CH.
                    if (!string.IsNullOrEmpty(bic))
                    {
                        docType.Value = "Bic";
                        subnode.InnerText = bic;
                    }
                    else if (!string.IsNullOrEmpty(ibanNumber))
                    {
                        docType.Value = "Iban";
                        subnode.InnerText = ibanNumber;
                    }
                    else if (!string.IsNullOrEmpty(depSlip))
                    {
                        docType.Value = "Esr";
                        subnode.InnerText = depSlip;
                    }

                    subnode.Attributes.Append(docType);
                    docType = document.CreateAttribute("Country");
                    docType.Value = "CH";
                    subnode.Attributes.Append(docType);

                    bankInfo.AppendChild(subnode);
                    biller.AppendChild(bankInfo);
                }
            }

            header.AppendChild(biller);


            // Create PAYER nodes
            XmlNode payer = document.CreateElement("PAYER");
            // The payer PARTY-ID is the same receiver ID used as IC-RECEIVER. The payer address
            // comes from the payer-account columns of the invoice row.
            payer.AppendChild(GetPidNode(document, (string)invoiceAndReceiverData.GetValue("Account_EBillProvider_Receiver")));
            payer.AppendChild(GetNameAddressNode(document, invoiceAndReceiverData, languageNo));
            header.AppendChild(payer);

            return header;
        }

        /// <summary>
        /// Wraps a party ID as PARTY-ID containing a Pid element.
        /// </summary>
        private XmlNode GetPidNode(XmlDocument document, string pid)
        {
            XmlElement PARTY_ID = document.CreateElement("PARTY-ID");
            XmlNode pid_node = document.CreateElement("Pid");
            pid_node.InnerText = pid;
            PARTY_ID.AppendChild(pid_node);

            return PARTY_ID;
        }

        /// <summary>
        /// Builds SUMMARY: invoice and VAT totals, one TAX element per tax code, PAYMENT-TERMS and
        /// the invoice report. A total of zero or below is rejected before any element is built.
        /// </summary>
        private XmlNode GetSummaryNode(XmlDocument document, Table invoiceAndReceiverData, Table lineItems)
        {
            // check negative total amount
            decimal invoiceTotal = Convert.ToDecimal(invoiceAndReceiverData.GetValue("SalesDocument_AmountTotal"));
            decimal taxTotal = Convert.ToDecimal(invoiceAndReceiverData.GetValue("SalesDocument_AmountTax"));
            // Zero is rejected as well as negative values, so an invoice whose total is 0.00
            // cannot be sent.
            if (invoiceTotal <= 0)
            {
                LocalizableException ex =
                    new LocalizableException("EBillServiceNegativeTotalAmount",
                        "Invoice total amount should be greater than zero");
                EBillService.ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            XmlNode SUMMARY = document.CreateElement("SUMMARY");
            XmlNode invoiceAmount = document.CreateElement("INVOICE-AMOUNT");
            XmlNode amount = document.CreateElement("Amount");
            // The "F" format with the invariant culture gives two decimals and a dot separator
            // whatever the server locale; for example, 1234.5 becomes "1234.50".
            amount.InnerText = invoiceTotal.ToString("F", CultureInfo.InvariantCulture);
            invoiceAmount.AppendChild(amount);
            SUMMARY.AppendChild(invoiceAmount);

            XmlNode vatAmount = document.CreateElement("VAT-AMOUNT");
            amount = document.CreateElement("Amount");
            amount.InnerText = taxTotal.ToString("F", CultureInfo.InvariantCulture);
            vatAmount.AppendChild(amount);
            SUMMARY.AppendChild(vatAmount);

            // Tax Totals
            var taxcodesDict = new Dictionary<long, List<int>>();
            // Groups row indexes by tax code ID. Example: row 0 (code 7, amount 100.00, tax 7.70),
            // row 1 (code 3, 50.00, 1.25) and row 2 (code 7, 20.00, 1.54) give code 7 → [0, 2] and
            // code 3 → [1].
            for (int i = 0; i < lineItems.RowCount; i++)
            {
                long id = Convert.ToInt64(lineItems.GetValue(i, "SalesDocumentItem_Taxcode_ID"));
                if (!taxcodesDict.ContainsKey(id))
                {
                    taxcodesDict.Add(id, new List<int>());
                }

                taxcodesDict[id].Add(i);
            }
            
            // Each group produces one TAX element, with the summed net amounts as TAX-BASIS and
            // the summed tax as Amount. In the example, code 7 gives basis 120.00 and tax 9.24,
            // and code 3 gives 50.00 and 1.25.
            foreach(var list in taxcodesDict)
            {
                decimal taxcodeAmount = 0;
                decimal taxcodeAmountTax = 0;

                foreach (int rowIndex in list.Value)
                {
                    // The casts unbox the cells, so the amount columns must hold decimals.
                    taxcodeAmount += (decimal) lineItems.GetValue(rowIndex, "SalesDocumentItem_Amount");
                    taxcodeAmountTax += (decimal) lineItems.GetValue(rowIndex, "SalesDocumentItem_AmountTax");
                }

                XmlNode taxcode = document.CreateElement("TAX");
                XmlNode taxBasis = document.CreateElement("TAX-BASIS");
                amount = document.CreateElement("Amount");
                amount.InnerText = taxcodeAmount.ToString("F", CultureInfo.InvariantCulture);
                taxBasis.AppendChild(amount);
                taxcode.AppendChild(taxBasis);
                XmlNode rate = document.CreateElement("Rate");
                XmlAttribute categ = document.CreateAttribute("Category");
                categ.Value = "S";
                rate.Attributes.Append(categ);
                // The rate is read from the group's first row. All rows in a group share the tax
                // code and therefore its percentage. Category is always S.
                rate.InnerText = ((decimal)lineItems.GetValue(list.Value[0], "Taxcode_Percent")).ToString("F", CultureInfo.InvariantCulture);
                taxcode.AppendChild(rate);
                amount = document.CreateElement("Amount");
                amount.InnerText = taxcodeAmountTax.ToString("F", CultureInfo.InvariantCulture);
                taxcode.AppendChild(amount);
                SUMMARY.AppendChild(taxcode);
            }

            
            // Fill in discount fields only if they are filled in PaymentCondition properly
            decimal discountPercent =
                (decimal)invoiceAndReceiverData.GetValue("PaymentCondition_DiscountPercent");
            short discountDays = (short)invoiceAndReceiverData.GetValue("PaymentCondition_DiscountDays");
            // Discount terms count only when both the percentage and the days are nonzero. A
            // percentage with zero days falls back to the no-discount terms.
            bool hasValidDiscountSettings = discountPercent != 0 && discountDays != 0;

            XmlNode PAYMENT_TERMS = document.CreateElement("PAYMENT-TERMS");
            XmlNode BASIC_nodeWithoutDiscount = document.CreateElement("BASIC");
            XmlAttribute PaymentType_noDisc = document.CreateAttribute("Payment-Type");

            // With a discount, BASIC gets Payment-Type ESR and Terms-Type 1; without one it gets
            // ESP and 5. In both cases TERMS/Date holds the due date.
            if (hasValidDiscountSettings)
            {
                PaymentType_noDisc.Value = "ESR";
            }
            else
            {
                PaymentType_noDisc.Value = "ESP";
            }

            BASIC_nodeWithoutDiscount.Attributes.Append(PaymentType_noDisc);

            XmlAttribute type_noDisc = document.CreateAttribute("Terms-Type");

            if (hasValidDiscountSettings)
            {
                type_noDisc.Value = "1";
            }
            else
            {
                type_noDisc.Value = "5";
            }

            BASIC_nodeWithoutDiscount.Attributes.Append(type_noDisc);

            XmlNode TERMS_nodeWithoutDiscount = document.CreateElement("TERMS");
            XmlNode tag_DATE_nodeWithoutDiscount = document.CreateElement("Date");
            // Unlike GetDateNode, this Date element has no Format attribute, but the text format
            // is the same.
            tag_DATE_nodeWithoutDiscount.InnerText =
                ((DateTime)invoiceAndReceiverData.GetValue("SalesDocument_DateDue")).ToString("yyyyMMdd");
            TERMS_nodeWithoutDiscount.AppendChild(tag_DATE_nodeWithoutDiscount);
            BASIC_nodeWithoutDiscount.AppendChild(TERMS_nodeWithoutDiscount);
            PAYMENT_TERMS.AppendChild(BASIC_nodeWithoutDiscount);

            // The DISCOUNT block follows BASIC only when the discount settings are valid. Its
            // Terms-Type, Payment-Period Type, On-Or-After and Reference-Day values are fixed;
            // only the percentage and the day count vary. Example: 2 percent within 10 days gives
            // Discount-Percentage 2.00 and Payment-Period 10.
            if (hasValidDiscountSettings)
            {
                XmlNode discount = document.CreateElement("DISCOUNT");
                XmlAttribute discountType = document.CreateAttribute("Terms-Type");
                discountType.Value = "22";
                discount.Attributes.Append(discountType);

                XmlNode discountPercentElement = document.CreateElement("Discount-Percentage");
                discountPercentElement.InnerText = discountPercent.ToString("F", CultureInfo.InvariantCulture);
                discount.AppendChild(discountPercentElement);

                XmlNode terms = document.CreateElement("TERMS");

                XmlNode paymentPeriod = document.CreateElement("Payment-Period");
                XmlAttribute typeAttribute = document.CreateAttribute("Type");
                typeAttribute.Value = "CD";
                paymentPeriod.Attributes.Append(typeAttribute);

                XmlAttribute onOrAfterAttribute = document.CreateAttribute("On-Or-After");
                onOrAfterAttribute.Value = "3";
                paymentPeriod.Attributes.Append(onOrAfterAttribute);

                XmlAttribute referenceDayAttribute = document.CreateAttribute("Reference-Day");
                referenceDayAttribute.Value = "5";
                paymentPeriod.Attributes.Append(referenceDayAttribute);

                paymentPeriod.InnerText = Convert.ToString(discountDays);
                terms.AppendChild(paymentPeriod);
                discount.AppendChild(terms);
                PAYMENT_TERMS.AppendChild(discount);
            }

            SUMMARY.AppendChild(PAYMENT_TERMS);

            // Back-Pack-Container
            long salesDocumentId = Convert.ToInt64(invoiceAndReceiverData.GetValue("SalesDocument_ID"));
            XmlNode BackPackContainer = document.CreateElement("Back-Pack-Container");
            // The rendered invoice report for the same document is embedded as Base64 text, so the
            // printable invoice travels inside the XML.
            BackPackContainer.InnerText = Convert.ToBase64String(EBillXmlGeneratorUtils.GetInvoiceReport(salesDocumentId));
            SUMMARY.AppendChild(BackPackContainer);

            return SUMMARY;
        }
    }
}
