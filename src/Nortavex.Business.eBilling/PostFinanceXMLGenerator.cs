/*
 * Builds the provider's e-bill XML for one sales invoice and returns it as bytes. GetInvoiceXML
 * loads the invoice row with its customer address. It then sends three batched queries for the
 * active connector configuration, the sending company with its sales bank account, and the invoice
 * line items, and throws a localized or plain exception when data, status, settings or the due
 * date fail. Next it creates a new XmlDocument in the shared document field and assembles
 * Envelope, Header, Body, DeliveryInfo, Bill and Appendix through the private Get...Node helpers,
 * which all create elements from that document and add leaf values through AppendChildNode. The
 * helpers work only after GetInvoiceXML has assigned document, and the order of the append calls
 * is the order of elements in the output. The string arrays at the end supply the SELECT column
 * lists, so any column read with GetValue must be listed in the matching array.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;

using Nortavex.Connectivity.eBilling.Interfaces;

namespace Nortavex.Business.eBilling
{
    /// <summary>
    /// Implements the e-bill XML generator interface. Every helper below reads the document field,
    /// which each GetInvoiceXML call replaces before building.
    /// </summary>
    [Obsolete("CR 41494")]
    internal class PostFinanceXMLGenerator : IEBillInvoiceXMLGenerator
    {
        // document level
        private XmlDocument document;

        /// <summary>
        /// Most validation runs before any XML is built. The helpers add further mandatory-field
        /// checks while building, so a bill can still fail late. The identifier is written both as
        /// the bill's DocumentID and as the delivery TransactionID.
        /// </summary>
        public byte[] GetInvoiceXML(long InvoiceID, string identifier)
        {
            //------------------------------------------ Sanity data checks & validation ------------------------------------------
            Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0,
                "Started InvoiceXML generation for PF invoice={0} with identifier='{1}'. Collecting data now", InvoiceID, identifier);

            // One StringBuilder is reused for all four statements and cleared between them.
            StringBuilder sql = new StringBuilder();
            // The invoice columns (invoiceDataFields) are combined with the customer account's
            // address columns, so this single row also feeds GetReceiverPartyNode, GetSummaryNode
            // and GetAchievementDate.
            sql.Append("SELECT " + string.Join(", ", invoiceDataFields) + ", " + string.Join(", ", accountAddressFields));
            sql.Append(" FROM [terpSalesDocuments] INNER JOIN [terpAccounts] ON [Account_ID] = [SalesDocument_Account_ID] ");
            // The left join keeps the invoice row when no payment condition is linked. The inner
            // join on accounts drops invoices whose account row is missing, and those are then
            // reported as not found.
            sql.Append("LEFT OUTER JOIN [terpPaymentConditions] ON [PaymentCondition_ID] = [SalesDocument_PaymentCondition_ID] ");
            sql.Append("WHERE [SalesDocument_ID] = ");
            sql.Append(OblaTec.BW2Global.BW2GlobalModule.CDBStr(InvoiceID));
            OblaTec.BW2Browser.Tools.Table invoiceData = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable(sql.ToString());
            if (invoiceData.RowCount == 0)
            {
                throw new OblaTec.BW2Global.BW2Exception("There is no invoice with such Invoice_ID or data is incomplete");
            }

            // Only invoices in the debtor status may be sent. The status column is converted to
            // Int64 and compared to the fixed status ID.
            if (Convert.ToInt64(invoiceData.GetValue(0, "SalesDocument_Status_Dimension_ID")) !=
                OblaTec.BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.InDebtor)
            {
                throw new OblaTec.BW2Global.BW2Exception("Invoice must have status [Debtor] in order to be sent as an e-Bill");
            }

            // The remaining three statements run together through GetTables. The array index is
            // also the result index read back when the result tables are unpacked.
            string[] sqlQueries = new string[3];

            sql.Clear();
            // Selects the configuration XML of active connectors that belong to the invoice's
            // company and whose service type equals the customer account's e-bill provider
            // dimension.
            sql.Append("SELECT [ExternalConnector_ConfigXML] FROM [terpExternalConnectors] ");
            sql.Append("INNER JOIN [terpEBillServiceConnectors] ON [EBillServiceConnector_ID] = [ExternalConnector_ID] ");
            sql.Append("WHERE [ExternalConnector_Active]=1 AND [EBillServiceConnector_Company_ID] = ");
            sql.Append(OblaTec.BW2Global.BW2GlobalModule.CDBStr(invoiceData.GetValue("SalesDocument_Company_ID")));
            sql.Append(" AND [EBillServiceConnector_ServiceType_Dimension_ID] = ");
            sql.Append(OblaTec.BW2Global.BW2GlobalModule.CDBStr(invoiceData.GetValue("Account_EBillProvider_Dimension_ID")));
            sqlQueries[0] = sql.ToString();

            sql.Clear();
            // Reads the same address columns for the company's own account, plus its bank and VAT
            // columns. The inner join means a company without a sales bank account returns no row
            // and fails the sender check below.
            sql.Append("SELECT " + string.Join(", ", senderCompanyFields) + ", " + string.Join(", ", accountAddressFields));
            sql.Append(" FROM [terpCompanies] INNER JOIN [terpAccounts] ON [Account_ID] = [Company_Account_ID] ");
            sql.Append("INNER JOIN [terpBankAccounts] ON [BankAccount_ID] = [Company_Sales_BankAccount_ID] WHERE [Company_ID] = ");
            sql.Append(OblaTec.BW2Global.BW2GlobalModule.CDBStr(invoiceData.GetValue("SalesDocument_Company_ID")));
            sqlQueries[1] = sql.ToString();

            sql.Clear();
            // The inner join on units drops items without a unit. The per-account variant join is
            // limited to the invoice's own account.
            sql.Append("SELECT " + string.Join(", ", lineItemFields));
            sql.Append(" FROM [terpSalesDocumentsItems] LEFT OUTER JOIN [terpTaxcodes] ON [Taxcode_ID] = [SalesDocumentItem_Taxcode_ID] ");
            sql.Append("LEFT OUTER JOIN [terpProductsVariants] ON [ProductVariant_ID] = [SalesDocumentItem_ProductVariant_ID] ");
            sql.Append("INNER JOIN [terpUnits] ON [SalesDocumentItem_Unit_ID] = [Unit_ID] ");
            sql.Append("LEFT OUTER JOIN [terpProducts] on [Product_ID] = [SalesDocumentItem_Product_ID] ");
            sql.Append("LEFT OUTER JOIN [terpProductsVariantsAccounts] ON [ProductVariant_ID] = [ProductVariantAccount_ProductVariant_ID] ");
            sql.Append("AND [ProductVariantAccount_Account_ID] = ");
            sql.Append(invoiceData.GetValue("SalesDocument_Account_ID"));
            sql.Append(" WHERE [SalesDocumentItem_SalesDocument_ID] = ");
            sql.Append(invoiceData.GetValue("SalesDocument_ID"));
            sqlQueries[2] = sql.ToString();

            // Result order matches sqlQueries: connector configuration, sender company, line
            // items.
            OblaTec.BW2Browser.Tools.Table[] dataTables = OblaTec.BW2Browser.Portal.CurrentInstance.GetTables(sqlQueries);
            OblaTec.BW2Browser.Tools.Table syncData = dataTables[0];
            OblaTec.BW2Browser.Tools.Table senderCompany = dataTables[1];
            OblaTec.BW2Browser.Tools.Table lineItems = dataTables[2];

            // check for empty tables
            if (syncData.RowCount == 0)
            {
                // The placeholders are filled with the provider type and company IDs. Each
                // localized exception in this class is traced at Information level before it is
                // thrown.
                Nortavex.LocalizableException exSyncData = new Nortavex.LocalizableException("EBillServiceProviderNotConfiguredForCompany",
                    "e-Billing service provider of type [{providerType:Medium}] is not configured for company [{company:Medium}]");
                // These values are cast directly to long, so the columns must come back as Int64.
                exSyncData.LocalizableMessage.SetId("providerType", ((long)invoiceData.GetValue("Account_EBillProvider_Dimension_ID")));
                exSyncData.LocalizableMessage.SetId("company", ((long)invoiceData.GetValue("SalesDocument_Company_ID")));

                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exSyncData.Message);
                throw exSyncData;
            }
            if (senderCompany.RowCount == 0)
            {
                throw new OblaTec.BW2Global.BW2Exception("Sender company data is invalis");
            }

            // line items would be empty if taxcode was not set
            if (lineItems.RowCount == 0)
            {
                // Invoices without item rows stop here, before the connector configuration is
                // parsed.
                LocalizableException exLineItems = new LocalizableException("EBillServiceNoLineItemsInInvoice", "There is no line items in such invoice");
                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exLineItems.Message);
                throw exLineItems;
            }

            Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Collecting necessary data complete");

            // extract invoice data
            long AccountIDDeliveryAddress = Convert.ToInt64(invoiceData.GetValue("SalesDocument_AddressDeliveryNoteTo_Account_ID"));
            // Account IDs of optional separate invoice and delivery addresses. A value of 0 means
            // none, and the matching InvoiceReceivingParty element is then skipped.
            long AccountIDInvoiceAddress = Convert.ToInt64(invoiceData.GetValue("SalesDocument_AddressInvoiceTo_Account_ID"));
            long DimIDinvoiceLanguage = Convert.ToInt64(invoiceData.GetValue("SalesDocument_Language_Dimension_ID"));
            // The language dimension's name text is converted with Convert.ToInt32, so it must
            // hold a number. That number is only used as the language for the country-code lookup
            // in GetAccountAddressNode. DimIDinvoiceLanguage itself picks the two-letter Language
            // code.
            int invoiceLanguageNo = Convert.ToInt32(OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemText(Convert.ToInt32(DimIDinvoiceLanguage), "[{Dimension_Name}]"));

            string serviceConfigXML = (string)syncData.GetValue("ExternalConnector_ConfigXML");
            XmlDocument xmlDoc = new XmlDocument();
            // LoadXml runs outside the try blocks below, so malformed configuration text surfaces
            // as an XmlException rather than the localized configuration error.
            xmlDoc.LoadXml(serviceConfigXML);

            string BillerID;
            try
            {
                // A missing Credentials element or BillerID attribute makes the chained access
                // throw inside the try. Any exception here becomes the same localized
                // configuration error, naming the element path.
                BillerID = xmlDoc.GetElementsByTagName("Credentials")[0].Attributes.GetNamedItem("BillerID").InnerText;
            }
            catch (Exception)
            {
                Nortavex.LocalizableException exBillerID = new Nortavex.LocalizableException("EBillServiceInvalidConfiguration",
                    "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
                exBillerID.LocalizableMessage.SetString("serviceName", "PostFinance");
                exBillerID.LocalizableMessage.SetString("elementName", "'Credentials->BillerID'");

                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exBillerID.Message);
                throw exBillerID;
            }

            // The value is checked only later, in GetPaymentInformationNode, which accepts IBAN
            // alone.
            string paymentType = "";
            try
            {
                // Only the first Config element is read. The TaxLiability lookup below searches
                // the configuration again.
                paymentType = xmlDoc.GetElementsByTagName("Config")[0].Attributes.GetNamedItem("PaymentType").InnerText;
            }
            catch (Exception)
            {
                Nortavex.LocalizableException exConfig = new Nortavex.LocalizableException("EBillServiceInvalidConfiguration",
                    "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
                exConfig.LocalizableMessage.SetString("serviceName", "PostFinance");
                exConfig.LocalizableMessage.SetString("elementName", "'Config->PaymentType'");

                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exConfig.Message);
                throw exConfig;
            }

            bool taxLiability;
            try
            {
                // Boolean.Parse accepts only "True" or "False" in any case, with surrounding
                // whitespace allowed. A value such as "1" or "yes" is reported as an invalid
                // TaxLiability.
                taxLiability = Boolean.Parse(xmlDoc.GetElementsByTagName("Config")[0].Attributes.GetNamedItem("TaxLiability").InnerText);
            }
            catch (Exception)
            {
                Nortavex.LocalizableException exConfig = new Nortavex.LocalizableException("EBillServiceInvalidConfiguration",
                    "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
                exConfig.LocalizableMessage.SetString("serviceName", "PostFinance");
                exConfig.LocalizableMessage.SetString("elementName", "'Config->TaxLiability'");

                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exConfig.Message);
                throw exConfig;
            }

            // service limitations on business logic

            // date due until
            if (!EBillXmlGeneratorUtils.IsDateDueValid((DateTime)invoiceData.GetValue("SalesDocument_DateDue")))
            {
                // Validity is decided by EBillXmlGeneratorUtils.IsDateDueValid. The column value
                // is cast straight to DateTime before the check.
                Nortavex.LocalizableException exDateDue = new Nortavex.LocalizableException("EBillServiceInvalidDateDue", "Date due until field must be in the future");
                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exDateDue.Message);
                throw exDateDue;
            }

            //------------------------------------------ XML creation ------------------------------------------

            Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Started to create XML");
            // A new document for each call replaces the previous one. All elements below are
            // created from it.
            document = new XmlDocument();
            document.CreateXmlDeclaration("1.0", "UTF-8", null);

            XmlElement envelope = document.CreateElement("Envelope");
            // Declares the standard XML Schema and schema-instance prefixes on the root element
            // and sets a fixed type attribute.
            envelope.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema");
            envelope.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");
            envelope.SetAttribute("type", "string");
            // The root is appended first, because a document accepts only one element child and
            // everything else hangs below Envelope.
            document.AppendChild(envelope);

            // get header
            string BillerCompany = (string)senderCompany.GetValue("Account_LastName");
            // The sender company account's Account_LastName is used as the envelope's From value.
            XmlElement headerNode = GetHeaderNode(BillerCompany);
            envelope.AppendChild(headerNode);

            XmlElement body = document.CreateElement("Body");
            envelope.AppendChild(body);

            // get delivery info
            string eBillAccountID = (string)invoiceData.GetValue("Account_EBillProvider_Receiver");
            // The invoice date, formatted yyyy-MM-dd, serves both as DeliveryInfo's DeliveryDate
            // and as the bill header's DocumentDate.
            DateTime deliveryDateDT = (DateTime)invoiceData.GetValue("SalesDocument_Date");
            string deliveryDate = deliveryDateDT.ToString("yyyy-MM-dd");

            // eBillAccountID is the customer account's provider receiver value read from the main
            // invoice row.
            XmlElement deliveryInfo = GetDeliveryInfoNode(BillerID, eBillAccountID, deliveryDate, identifier);
            body.AppendChild(deliveryInfo);

            XmlElement bill = document.CreateElement("Bill");
            body.AppendChild(bill);

            XmlElement header = document.CreateElement("Header");
            bill.AppendChild(header);

            // The bill header is filled in this order: DocumentType, DocumentID, DocumentDate,
            // SenderParty, ReceiverParty, optional receiving parties, AchievementDate, Currency,
            // optional AccountAssignment, Language, PaymentInformation.
            AppendChildNode(header, "DocumentType", "BILL");
            AppendChildNode(header, "DocumentID", identifier);
            AppendChildNode(header, "DocumentDate", deliveryDate);

            // taxLiability drives four things: the sender's TaxLiability code and TaxID, the
            // per-line Tax elements, and the summary Tax block.
            XmlElement tempNode = GetSenderPartyNode(taxLiability, senderCompany, invoiceLanguageNo);
            header.AppendChild(tempNode);

            // The receiver address comes from the main invoice row's account columns, so no extra
            // query is needed.
            tempNode = GetReceiverPartyNode(invoiceData, invoiceLanguageNo);
            header.AppendChild(tempNode);

            if (AccountIDInvoiceAddress != 0)
            {
                // Each separate address needs its own query with the same column list. The
                // partyType label passed with it appears in error texts such as "invoice receiver
                // ZIP code".
                OblaTec.BW2Browser.Tools.Table invoiceAddressTable = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable("SELECT " + string.Join(", ", accountAddressFields) + " FROM [terpAccounts] WHERE [Account_ID] = " + AccountIDInvoiceAddress);
                tempNode = GetInvoiceReceiverPartyNode("invoice receiver", invoiceAddressTable, invoiceLanguageNo);
                header.AppendChild(tempNode);
            }

            if (AccountIDDeliveryAddress != 0)
            {
                OblaTec.BW2Browser.Tools.Table invoiceDeliveryAddressTable = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable("SELECT " + string.Join(", ", accountAddressFields) + " FROM [terpAccounts] WHERE [Account_ID] = " + AccountIDDeliveryAddress);
                tempNode = GetInvoiceReceiverPartyNode("delivery place", invoiceDeliveryAddressTable, invoiceLanguageNo);
                header.AppendChild(tempNode);
            }

            // GetAchievementDate falls back to the invoice date when the service period is not
            // set.
            header.AppendChild(GetAchievementDate(invoiceData));

            tempNode = document.CreateElement("Currency");
            // The currency code text is looked up in the cache by the invoice's currency ID.
            tempNode.InnerText = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemText(
                Convert.ToInt32(invoiceData.GetValue("SalesDocument_Currency_ID")), "[{Currency_Code}]");
            header.AppendChild(tempNode);

            string clientReference = (string)invoiceData.GetValue("SalesDocument_YourReference");
            // AccountAssignment is written only when the client reference is non-empty. Its
            // OrderDate is omitted inside when YourDate has year 1.
            if (!String.IsNullOrEmpty(clientReference))
            {
                DateTime clientReferenceDate = (DateTime)invoiceData.GetValue("SalesDocument_YourDate");
                header.AppendChild(GetAccountAssignmentNode(clientReference, clientReferenceDate));
            }

            // Languages other than the four mapped ones throw a localized error at this point,
            // after the parties have already been built.
            string language = GetPostFinanceLanguageCode(DimIDinvoiceLanguage);
            AppendChildNode(header, "Language", language);

            header.AppendChild(GetPaymentInformationNode(paymentType, senderCompany, invoiceData));

            XmlElement lineItemsNode = document.CreateElement("LineItems");
            bill.AppendChild(lineItemsNode);

            // Ignore text type line-items
            for (int i = 0; i < lineItems.RowCount; i++)
            {
                // Each row's business-object ID is resolved to a GUID. Only rows whose GUID equals
                // one of the three fixed values become LineItem elements; all other rows are left
                // out.
                long BOID = Convert.ToInt64(lineItems.GetValue(i, "SalesDocumentItem_BOID"));
                string BOGUID = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemGUIDbyID(BOID);
                if (BOGUID.Equals("2302b62e-6a2e-4d5c-b2de-599054c823e8")
                    || BOGUID.Equals("02828481-72fe-4fc4-b90c-e6c9b03adcac")
                    || BOGUID.Equals("d4dff730-df13-4574-a6c3-d61c80693d06"))
                {
                    // The row index is passed so GetLineItemNode reads all of its columns from
                    // that same row.
                    lineItemsNode.AppendChild(GetLineItemNode(taxLiability, lineItems, i));
                }
            }

            // GetSummaryNode receives the whole lineItems table, so its per-rate tax sums also
            // cover rows skipped by the GUID filter. The Appendix goes into Body after Bill, not
            // inside Bill.
            bill.AppendChild(GetSummaryNode(taxLiability, invoiceData, lineItems));
            body.AppendChild(GetAppendixNode(InvoiceID));

            Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "XML generation complete");
            // Serialization of the finished document to bytes is left to EBillXmlGeneratorUtils.
            return EBillXmlGeneratorUtils.GetXmlDocumentBytes(document);
        }

        /// <summary>
        /// Wraps a single Document element that carries the invoice report. Its MimeType matches
        /// the PDFAppendix value declared as BillDetailsType in DeliveryInfo.
        /// </summary>
        private XmlElement GetAppendixNode(long invoiceId)
        {
            XmlElement appendix = document.CreateElement("Appendix");
            XmlElement doc = document.CreateElement("Document");

            doc.SetAttribute("MimeType", "x-Application/PDFAppendix");
            // The report bytes are embedded as Base64 text, so the output grows by about a third
            // of the report size.
            doc.InnerText = Convert.ToBase64String(EBillXmlGeneratorUtils.GetInvoiceReport(invoiceId));

            appendix.AppendChild(doc);
            return appendix;
        }

        /// <summary>
        /// Builds the summary from the invoice totals. The per-rate tax breakdown is computed from
        /// the item rows, while TotalTax and the totals come from the invoice header.
        /// </summary>
        private XmlElement GetSummaryNode(bool taxLiability, OblaTec.BW2Browser.Tools.Table data, OblaTec.BW2Browser.Tools.Table lineItems)
        {
            XmlElement summary = document.CreateElement("Summary");

            // prepare calculations
            decimal totalPrice = (decimal)data.GetValue("SalesDocument_AmountTotal");
            // These are direct unboxing casts, so the column types must match exactly;
            // PaymentCondition_DaysNet, for example, must be Int16.
            decimal totalTaxAmount = (decimal)data.GetValue("SalesDocument_AmountTax");
            decimal rounding = (decimal)data.GetValue("SalesDocument_AmountRoundingDiff");
            decimal discountPercent = (decimal)data.GetValue("PaymentCondition_DiscountPercent");
            Int16 daysToPayWithDiscount = (Int16)data.GetValue("PaymentCondition_DaysNet");

            // zero amount invoice guard
            if (totalPrice <= 0)
            {
                // A zero or negative total ends the call here, after the rest of the bill has been
                // assembled, so nothing is returned.
                var ex = new Nortavex.LocalizableException("EBillServiceNegativeTotalAmount", "Invoice total amount should be greater than zero");
                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, ex.Message);
                throw ex;
            }

            // tax element is present only when tax liability is set
            if (taxLiability)
            {
                // Groups row indexes by tax code ID. For example, rows 0 and 2 with tax code 5 and
                // row 1 with tax code 7 give {5: [0, 2], 7: [1]}.
                Dictionary<long, List<int>> taxcodeRows = new Dictionary<long, List<int>>();

                // sorted line items by their taxcode
                // [Taxcode, LineItemRowIndex[]]
                for (int i = 0; i < lineItems.RowCount; i++)
                {
                    long taxCodeID = Convert.ToInt64(lineItems.GetValue(i, "SalesDocumentItem_Taxcode_ID"));
                    if (!taxcodeRows.ContainsKey(taxCodeID))
                    {
                        taxcodeRows.Add(taxCodeID, new List<int>());
                    }
                    taxcodeRows[taxCodeID].Add(i);
                }

                // calculate amount sums for each taxcode + get amount for the first taxcode item for rate
                // create TaxDetail XML elements for each taxcode
                XmlElement tax = document.CreateElement("Tax");
                // Each group becomes one TaxDetail. For example, bases 100.00 and 50.00 with taxes
                // 7.70 and 3.85 give base 150.00, amount 11.55 and inclusive 161.55.
                foreach (KeyValuePair<long, List<int>> kvp in taxcodeRows)
                {
                    decimal taxExclusiveSum = 0, taxAmountSum = 0;

                    foreach (int rowIndex in kvp.Value)
                    {
                        taxExclusiveSum += (decimal)lineItems.GetValue(rowIndex, "SalesDocumentItem_Amount");
                        taxAmountSum += (decimal)lineItems.GetValue(rowIndex, "SalesDocumentItem_AmountTax");
                    }

                    // All rows in a group share one tax code, so the rate is taken from the
                    // group's first row.
                    decimal taxRate = (decimal)lineItems.GetValue(kvp.Value[0], "Taxcode_Percent");

                    // summary/tax/taxdetail element
                    tax.AppendChild(GetTaxDetailNode(taxRate, taxExclusiveSum, taxAmountSum));
                }
                // add TotalTax to Tax element
                AppendChildNode(tax, "TotalTax", totalTaxAmount.ToString("F", CultureInfo.InvariantCulture));

                // The Tax block comes before Discount and the totals in Summary.
                summary.AppendChild(tax);
            }

            // discount element only if discountPercent is greater than 0
            if (discountPercent > 0)
            {
                // Discount is written only for a positive percentage. Rate is formatted without
                // "F", so it keeps the decimal's own scale, and Days comes from the payment
                // condition's net days.
                XmlElement xmlDiscount = document.CreateElement("Discount");
                summary.AppendChild(xmlDiscount);

                // summary/discount
                AppendChildNode(xmlDiscount, "Rate", discountPercent.ToString(CultureInfo.InvariantCulture));
                AppendChildNode(xmlDiscount, "Days", daysToPayWithDiscount.ToString());
            }

            // The exclusive total is derived rather than read. For example, a total of 161.55
            // minus tax of 11.55 gives "150.00". The "F" format with the invariant culture always
            // yields two decimals and a dot.
            AppendChildNode(summary, "TotalAmountExclusiveTax", (totalPrice - totalTaxAmount).ToString("F", CultureInfo.InvariantCulture));
            AppendChildNode(summary, "TotalAmountInclusiveTax", totalPrice.ToString("F", CultureInfo.InvariantCulture));

            // rounding is optional since we do not always round our invoices
            if (rounding > 0)
            {
                // Only a positive rounding difference is written; zero or negative differences
                // leave Rounding out. TotalAmountDue repeats the inclusive total.
                AppendChildNode(summary, "Rounding", rounding.ToString("F", CultureInfo.InvariantCulture));
            }
            AppendChildNode(summary, "TotalAmountDue", totalPrice.ToString("F", CultureInfo.InvariantCulture));

            return summary;
        }

        // create LineItem XML element based on row line in the document table
        private XmlElement GetLineItemNode(bool taxLiability, OblaTec.BW2Browser.Tools.Table lineItem, int rowNumber)
        {
            // Builds one LineItem from a single row of the line item table. Mandatory-field
            // failures here abort the whole bill.
            XmlElement xmlLineItem = document.CreateElement("LineItem");

            // Every emitted line item uses the fixed type NORMAL.
            string LineItemType = "NORMAL";
            string LineItemId = Convert.ToInt64(lineItem.GetValue(rowNumber, "SalesDocumentItem_ID")).ToString();
            string LineItemProductGroup = "";
            string LineItemProductSubGroup = "";

            // The product's group dimension is sent as ProductSubGroup, and that dimension's
            // parent as ProductGroup. For example, subgroup 42 with parent 7 yields the medium
            // texts of 42 and 7. A parent of 0 leaves ProductGroup empty, and it is then omitted.
            long subGroupID = Convert.ToInt64(lineItem.GetValue(rowNumber, "Product_Group_Dimension_ID"));
            if (subGroupID != 0)
            {
                LineItemProductSubGroup = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(subGroupID);
                // The parent ID is parsed from cache text with Int32.Parse, so that text must be
                // numeric.
                int groupID = Int32.Parse(OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemText(subGroupID, "[{Dimension_Parent_Dimension_ID}]"));
                if (groupID != 0)
                {
                    LineItemProductGroup = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(groupID);
                }
            }

            string ProductDescription = (string)lineItem.GetValue(rowNumber, "SalesDocumentItem_Name");
            string ProductID = (string)lineItem.GetValue(rowNumber, "ProductVariant_Code");
            string EAN = (string)lineItem.GetValue(rowNumber, "ProductVariant_EuropeanArticleNo");
            // Quantity is formatted with two decimals, for example 3 becomes "3.00".
            string LineItemQuantity = ((decimal)lineItem.GetValue(rowNumber, "SalesDocumentItem_Quantity")).ToString("F", CultureInfo.InvariantCulture);
            string LineItemQuantityDescription = (string)lineItem.GetValue(rowNumber, "Unit_UNECE_UOM_Code");
            // UnitFactor is unboxed as double, unlike the decimal amount columns.
            string PriceUnit = ((double)lineItem.GetValue(rowNumber, "SalesDocumentItem_UnitFactor")).ToString("F", CultureInfo.InvariantCulture);

            // The tax code decides whether the unit price is sent as PriceInclusiveTax or as
            // PriceExclusiveTax.
            bool isTaxInclusive = (bool)lineItem.GetValue(rowNumber, "Taxcode_IsInclusive");

            string PriceInclusiveTax = "";
            string PriceExclusiveTax = "";

            //* NOTES: only one of price types are to be present, others will produce an invalid XML bill
            // if billed price includes tax (is inclusive of tax) then we will send the price as tax inclusive
            if (isTaxInclusive)
            {
                PriceInclusiveTax = ((decimal)lineItem.GetValue(rowNumber, "SalesDocumentItem_Prize")).ToString("F", CultureInfo.InvariantCulture);
            }
            // if billed price does NOT include tax (is exclusive of tax) then we will send the price as tax exclusive
            else
            {
                PriceExclusiveTax = ((decimal)lineItem.GetValue(rowNumber, "SalesDocumentItem_Prize")).ToString("F", CultureInfo.InvariantCulture);
            }

            // The item's Amount is treated as the tax-exclusive base, and the inclusive amount is
            // computed from it below.
            decimal AmountExclusiveTax = (decimal)lineItem.GetValue(rowNumber, "SalesDocumentItem_Amount");
            decimal AmountTax = (decimal)lineItem.GetValue(rowNumber, "SalesDocumentItem_AmountTax");
            string AccountAssignmentOrderReference = (string)lineItem.GetValue(rowNumber, "SalesDocumentItem_Reference");

            AppendChildNode(xmlLineItem, "LineItemType", LineItemType);
            AppendChildNode(xmlLineItem, "LineItemID", LineItemId);
            if (!string.IsNullOrEmpty(LineItemProductGroup)) AppendChildNode(xmlLineItem, "ProductGroup", LineItemProductGroup);
            if (!string.IsNullOrEmpty(LineItemProductSubGroup)) AppendChildNode(xmlLineItem, "ProductSubGroup", LineItemProductSubGroup);
            AppendChildNode(xmlLineItem, "ProductDescription", ProductDescription);
            if (!string.IsNullOrEmpty(ProductID)) AppendChildNode(xmlLineItem, "ProductID", ProductID);
            if (!string.IsNullOrEmpty(EAN)) AppendChildNode(xmlLineItem, "EAN", EAN);
            AppendChildNode(xmlLineItem, "Quantity", LineItemQuantity);

            // The UNECE unit code is mandatory; a single item without it aborts the whole bill.
            if (!string.IsNullOrEmpty(LineItemQuantityDescription))
            {
                AppendChildNode(xmlLineItem, "QuantityDescription", LineItemQuantityDescription);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'UNECE unit of measurement'");
            }

            AppendChildNode(xmlLineItem, "PriceUnit", PriceUnit);

            if (isTaxInclusive)
            {
                AppendChildNode(xmlLineItem, "PriceInclusiveTax", PriceInclusiveTax);
            }
            else
            {
                AppendChildNode(xmlLineItem, "PriceExclusiveTax", PriceExclusiveTax);
            }

            // The per-line Tax element is written only for tax-liable senders, matching the
            // summary's Tax block.
            if (taxLiability)
            {
                xmlLineItem.AppendChild(GetTaxNode((decimal)lineItem.GetValue(rowNumber, "Taxcode_Percent"),
                    AmountExclusiveTax, AmountTax));
            }

            // For example, 100.00 + 7.70 gives "107.70". The inclusive amount is written before
            // the exclusive one.
            AppendChildNode(xmlLineItem, "AmountInclusiveTax",
                (AmountExclusiveTax + AmountTax).ToString("F", CultureInfo.InvariantCulture));
            AppendChildNode(xmlLineItem, "AmountExclusiveTax",
                AmountExclusiveTax.ToString("F", CultureInfo.InvariantCulture));

            // in case the line reference is empty, we won't send it
            if (!string.IsNullOrEmpty(AccountAssignmentOrderReference))
            {
                // A year-1 date makes GetAccountAssignmentNode leave out OrderDate, so line
                // references carry only the OrderReference.
                xmlLineItem.AppendChild(GetAccountAssignmentNode(AccountAssignmentOrderReference, new DateTime(1, 1, 1)));
            }

            return xmlLineItem;
        }

        /// <summary>
        /// Wraps one TaxDetail for a single line, with TotalTax equal to that line's tax amount.
        /// </summary>
        private XmlElement GetTaxNode(decimal TaxcodePercent, decimal AmountExclusiveTax, decimal AmountTax)
        {
            XmlElement xmlTaxNode = document.CreateElement("Tax");
            xmlTaxNode.AppendChild(GetTaxDetailNode(TaxcodePercent, AmountExclusiveTax, AmountTax));
            AppendChildNode(xmlTaxNode, "TotalTax",
                AmountTax.ToString("F", CultureInfo.InvariantCulture));
            return xmlTaxNode;
        }

        /// <summary>
        /// Shared by the line items and the summary. Each amount is formatted with two decimals,
        /// for example rate 7.7 becomes "7.70", and the inclusive base is base plus tax.
        /// </summary>
        private XmlElement GetTaxDetailNode(decimal TaxcodePercent, decimal AmountExclusiveTax, decimal AmountTax)
        {
            XmlElement xmlTaxDetailNode = document.CreateElement("TaxDetail");
            AppendChildNode(xmlTaxDetailNode, "Rate", TaxcodePercent.ToString("F", CultureInfo.InvariantCulture));
            AppendChildNode(xmlTaxDetailNode, "Amount",
                AmountTax.ToString("F", CultureInfo.InvariantCulture));
            AppendChildNode(xmlTaxDetailNode, "BaseAmountExclusiveTax",
                AmountExclusiveTax.ToString("F", CultureInfo.InvariantCulture));
            AppendChildNode(xmlTaxDetailNode, "BaseAmountInclusiveTax",
                (AmountExclusiveTax + AmountTax).ToString("F", CultureInfo.InvariantCulture));
            return xmlTaxDetailNode;
        }

        /// <summary>
        /// Creates a child element with the given name and text. InnerText stores the value as
        /// text, so characters such as &amp; or &lt; are escaped on output rather than read as
        /// markup.
        /// </summary>
        private void AppendChildNode(XmlElement parent, string tag, string value)
        {
            XmlElement tempNode = document.CreateElement(tag);
            tempNode.InnerText = value;
            parent.AppendChild(tempNode);
        }

        /// <summary>
        /// The three common children are appended before the payment type is checked. Any exception
        /// below discards them together with the rest of the document.
        /// </summary>
        private XmlElement GetPaymentInformationNode(string paymentType, OblaTec.BW2Browser.Tools.Table senderCompany, OblaTec.BW2Browser.Tools.Table invoiceData)
        {
            XmlElement paymentInformation = document.CreateElement("PaymentInformation");

            string PaymentDueDate = ((DateTime)invoiceData.GetValue("SalesDocument_DateDue")).ToString("yyyy-MM-dd");

            // common payment information options are mandatory in every invoice
            AppendChildNode(paymentInformation, "PaymentDueDate", PaymentDueDate);
            AppendChildNode(paymentInformation, "PaymentType", paymentType);
            AppendChildNode(paymentInformation, "fixAmount", "No");

            // PaymentType: ESR
            if (paymentType == "ESR")
            {
                // ESR fails with a plain InvalidOperationException, not the localized
                // configuration error.
                throw new InvalidOperationException("ISR is obsolete.");
            }

            // PaymentType: IBAN
            else if (paymentType == "IBAN")
            {
                // IBAN is the only payment type that completes successfully.
                paymentInformation.AppendChild(GetIBANNode(senderCompany));
            }
            // we should have handled all of valid types of payment already
            else
            {
                // Any other value, including an empty one, is reported as an invalid
                // Config->PaymentType.
                Nortavex.LocalizableException exConfig = new Nortavex.LocalizableException("EBillServiceInvalidConfiguration",
                    "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");
                exConfig.LocalizableMessage.SetString("serviceName", "PostFinance");
                exConfig.LocalizableMessage.SetString("elementName", "'Config->PaymentType'");

                Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exConfig.Message);
                throw exConfig;
            }

            return paymentInformation;
        }

        /// <summary>
        /// BIC, bank name and IBAN are all mandatory and are checked in that order; the first empty
        /// one throws.
        /// </summary>
        private XmlElement GetIBANNode(OblaTec.BW2Browser.Tools.Table senderCompany)
        {
            string BIC = (string)senderCompany.GetValue("BankAccount_BankIdentifierCode");
            string bankName = (string)senderCompany.GetValue("BankAccount_Name");
            string iban = (string)senderCompany.GetValue("BankAccount_IBAN");

            XmlElement IBAN = document.CreateElement("IBAN");

            if (!string.IsNullOrEmpty(BIC))
            {
                AppendChildNode(IBAN, "BIC", BIC);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Bank Identifier Code'");
            }

            if (!string.IsNullOrEmpty(bankName))
            {
                AppendChildNode(IBAN, "BankName", bankName);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Bank name'");
            }

            if (!string.IsNullOrEmpty(iban))
            {
                AppendChildNode(IBAN, "IBAN", iban);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("IBAN");
            }

            return IBAN;
        }

        /// <summary>
        /// ReferencePosition is fixed at 1. OrderDate is a sibling of OrderReference and is written
        /// only when the year is above 1. For example, new DateTime(1, 1, 1) and DateTime.MinValue
        /// both have year 1, so they are omitted.
        /// </summary>
        private XmlElement GetAccountAssignmentNode(string reference, DateTime date)
        {
            XmlElement accountAssignment = document.CreateElement("AccountAssignment");

            // create "OrderReference" node
            XmlElement orderReferenceNode = document.CreateElement("OrderReference");
            accountAssignment.AppendChild(orderReferenceNode);

            AppendChildNode(orderReferenceNode, "ReferencePosition", "1");
            AppendChildNode(orderReferenceNode, "ReferenceType", "OrderReference");
            AppendChildNode(orderReferenceNode, "ReferenceValue", reference);

            // if the reference date is provided
            if (date.Year > 1)
            {
                AppendChildNode(accountAssignment, "OrderDate",
                    date.ToString("yyyy-MM-dd"));
            }

            return accountAssignment;
        }

        /// <summary>
        /// BillDetailsType is fixed to PDFAppendix, which matches the Appendix document added at
        /// the end of Body.
        /// </summary>
        private XmlElement GetDeliveryInfoNode(string billerID, string eBillAccountID, string DeliveryDate, string identifier)
        {
            XmlElement deliveryInfo = document.CreateElement("DeliveryInfo");

            AppendChildNode(deliveryInfo, "BillerID", billerID.ToString());
            AppendChildNode(deliveryInfo, "eBillAccountID", eBillAccountID.ToString());
            AppendChildNode(deliveryInfo, "DeliveryDate", DeliveryDate);
            AppendChildNode(deliveryInfo, "TransactionID", identifier);
            AppendChildNode(deliveryInfo, "BillDetailsType", "PDFAppendix");

            return deliveryInfo;
        }

        /// <summary>
        /// The receiver address is nested inside a PartyType element. The company name is not
        /// forced here.
        /// </summary>
        private XmlElement GetReceiverPartyNode(OblaTec.BW2Browser.Tools.Table partyInfo,
            int languageNo)
        {
            XmlElement xmlPartyInfo = document.CreateElement("ReceiverParty");
            XmlElement xmlPartyType = document.CreateElement("PartyType");
            xmlPartyInfo.AppendChild(xmlPartyType);

            xmlPartyType.AppendChild(GetAccountAddressNode("receiver", partyInfo,
                languageNo, false));

            return xmlPartyInfo;
        }

        /// <summary>
        /// Unlike the receiver and sender, the address here has no PartyType wrapper. partyType
        /// only labels error messages.
        /// </summary>
        private XmlElement GetInvoiceReceiverPartyNode(string partyType, OblaTec.BW2Browser.Tools.Table partyInfo,
            int languageNo)
        {
            XmlElement xmlPartyInfo = document.CreateElement("InvoiceReceivingParty");

            xmlPartyInfo.AppendChild(GetAccountAddressNode(partyType, partyInfo,
                languageNo, false));

            return xmlPartyInfo;
        }

        /// <summary>
        /// TaxLiability is written as VAT when liable and FRE otherwise, ahead of PartyType. TaxID
        /// follows the address inside PartyType only when liable, and the VAT number is not checked
        /// for emptiness.
        /// </summary>
        private XmlElement GetSenderPartyNode(bool taxLiability,
            OblaTec.BW2Browser.Tools.Table partyInfo, int languageNo)
        {
            string VATnumber = (string)partyInfo.GetValue("Company_VATNumber");

            XmlElement xmlPartyInfo = document.CreateElement("SenderParty");
            XmlElement xmlTaxLiability = document.CreateElement("TaxLiability");
            xmlTaxLiability.InnerText = taxLiability ? "VAT" : "FRE";
            xmlPartyInfo.AppendChild(xmlTaxLiability);
            XmlElement xmlPartyType = document.CreateElement("PartyType");
            xmlPartyInfo.AppendChild(xmlPartyType);

            xmlPartyType.AppendChild(GetAccountAddressNode("sender", partyInfo,
                languageNo, true));

            if (taxLiability) AppendChildNode(xmlPartyType, "TaxID", VATnumber);

            return xmlPartyInfo;
        }

        /// <summary>
        /// new DateTime(0) equals DateTime.MinValue and marks an unset date. If either bound is
        /// unset, both become the invoice date; for example, a set start with an unset end yields
        /// the invoice date twice. The second check throws only when the invoice date is unset too.
        /// </summary>
        private XmlElement GetAchievementDate(OblaTec.BW2Browser.Tools.Table invoiceData)
        {
            XmlElement achievementDate = document.CreateElement("AchievementDate");

            DateTime startDate = (DateTime)invoiceData.GetValue("SalesDocument_DateStart");
            DateTime endDate = (DateTime)invoiceData.GetValue("SalesDocument_DateEnd");

            // no start & end dates is an exceptional situation in which we will use invoice date instead
            if (startDate == new DateTime(0) || endDate == new DateTime(0))
            {
                startDate = (DateTime)invoiceData.GetValue("SalesDocument_Date");
                endDate = startDate;
            }
            // if no date is specified whatsoever then bail
            if (startDate == new DateTime(0) || endDate == new DateTime(0))
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Invoice date'");
            }

            string formattedStartDate = startDate.ToString("yyyy-MM-dd");
            string formattedEndDate = endDate.ToString("yyyy-MM-dd");

            AppendChildNode(achievementDate, "StartDateAchievement", formattedStartDate);
            AppendChildNode(achievementDate, "EndDateAchievement", formattedEndDate);

            return achievementDate;
        }

        /// <summary>
        /// isCompanyNameMandatory is true only for the sender. Name fields depend on
        /// Account_IsIndividualAccount, and address fields are required in a fixed order.
        /// </summary>
        private XmlElement GetAccountAddressNode(string partyType, OblaTec.BW2Browser.Tools.Table accountTable,
            int languageNo, bool isCompanyNameMandatory)
        {
            string title = "";
            string firstName = "";
            string lastName = "";
            string companyName = "";
            bool isIndividual = (bool)accountTable.GetValue("Account_IsIndividualAccount");

            // when IsIndividual == true we need 3 name fields specified
            // otherwise we need only company name field
            if (isCompanyNameMandatory && isIndividual)
            {
                // we need to reference "Account_LastName" because there is no "Account_CompanyName"
                companyName = (string)accountTable.GetValue("Account_LastName");
                // For an individual sender, an empty Account_LastName fails here with the 'Company
                // name' message before the 'Last name' check. Individuals never get a CompanyName
                // element.
                if (String.IsNullOrEmpty(companyName))
                {
                    throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Company name'");
                }
            }
            // For individuals only the last name is required. Title and first name are written
            // only when present.
            if (isIndividual)
            {
                title = (string)accountTable.GetValue("Account_Title");
                firstName = (string)accountTable.GetValue("Account_FirstName");
                lastName = (string)accountTable.GetValue("Account_LastName");
                if (String.IsNullOrEmpty(lastName))
                {
                    throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Last name'");
                }
            }
            else
            {
                // Organizations store their name in Account_LastName, which is written as
                // CompanyName.
                companyName = (string)accountTable.GetValue("Account_LastName");
                if (String.IsNullOrEmpty(companyName))
                {
                    throw EBillXmlGeneratorUtils.GetNullOrEmptyException("'Company name'");
                }
            }

            // An empty Street falls back to AddressLine1. AddressLine2 is written only after a
            // street line.
            string street = (string)accountTable.GetValue("Account_Street");
            if (String.IsNullOrEmpty(street))
            {
                street = (string)accountTable.GetValue("Account_AddressLine1");
            }
            string addressLine2 = (string)accountTable.GetValue("Account_AddressLine2");
            string poBox = (string)accountTable.GetValue("Account_POBox");
            string postalCode = (string)accountTable.GetValue("Account_PostalCode");
            string city = (string)accountTable.GetValue("Account_City");
            // The country dimension's code is read in the invoice's language number from
            // GetInvoiceXML.
            string countryCode = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemText(
                languageNo,
                Convert.ToInt32(accountTable.GetValue("Account_Country_Dimension_ID")),
                "[{Dimension_Code}]");
            string email = (string)accountTable.GetValue("Account_Email1");

            XmlElement addressNode = document.CreateElement("Address");

            if (isIndividual)
            {
                if (!String.IsNullOrEmpty(title))
                {
                    AppendChildNode(addressNode, "Title", title);
                }
                if (!String.IsNullOrEmpty(lastName))
                {
                    AppendChildNode(addressNode, "FamilyName", lastName);
                }
                if (!String.IsNullOrEmpty(firstName))
                {
                    AppendChildNode(addressNode, "GivenName", firstName);
                }
            }
            else
            {
                if (!String.IsNullOrEmpty(companyName))
                {
                    AppendChildNode(addressNode, "CompanyName", companyName);
                }
            }

            // either normal address or P.O. box must be provided
            if (String.IsNullOrEmpty(street) && String.IsNullOrEmpty(poBox))
            {
                // At least one of street and PO box is required, and both are written when
                // present. The error text is built from partyType, for example "receiver address".
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException(partyType + " address");
            }

            if (!String.IsNullOrEmpty(street))
            {
                AppendChildNode(addressNode, "Address1", street);
                if (!String.IsNullOrEmpty(addressLine2))
                {
                    AppendChildNode(addressNode, "Address2", addressLine2);
                }
            }

            if (!String.IsNullOrEmpty(poBox))
            {
                AppendChildNode(addressNode, "POBox", poBox);
            }

            // ZIP, City and Country are mandatory and are checked in that order; Email is
            // optional.
            if (!String.IsNullOrEmpty(postalCode))
            {
                AppendChildNode(addressNode, "ZIP", postalCode);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException(partyType + " ZIP code");
            }

            if (!String.IsNullOrEmpty(city))
            {
                AppendChildNode(addressNode, "City", city);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException(partyType + " city");
            }

            if (!String.IsNullOrEmpty(countryCode))
            {
                AppendChildNode(addressNode, "Country", countryCode);
            }
            else
            {
                throw EBillXmlGeneratorUtils.GetNullOrEmptyException(partyType + " country");
            }
            if (!String.IsNullOrEmpty(email))
            {
                AppendChildNode(addressNode, "Email", email);
            }

            return addressNode;
        }

        /// <summary>
        /// Resolves four fixed GUIDs to item IDs one after another and returns the code of the
        /// first match. Any other language dimension throws a localized error.
        /// </summary>
        private string GetPostFinanceLanguageCode(Int64 languageDimID)
        {
            if (languageDimID == OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("e51200bc-6246-441f-b032-85621ac49913"))
            {
                return "en"; // English
            }

            if (languageDimID == OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("bb7e73fb-9fe8-44ab-affd-dcc888a0169d"))
            {
                return "de"; // German
            }

            if (languageDimID == OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("02dd8048-0b5d-4ce1-a258-654274349f84"))
            {
                return "fr"; // French
            }

            if (languageDimID == OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("aa5d8c9e-ca7e-4a55-8553-ba0445c068fd"))
            {
                return "it"; // Italian
            }

            // PostFinance does not support other languages
            Nortavex.LocalizableException exLanguage = new Nortavex.LocalizableException("EBillServiceInvalidLanguage",
                "Wrong invoice language. Only English, German, Italian and French are available");
            Connectivity.eBilling.EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, exLanguage.Message);
            throw exLanguage;
        }

        // form the envelope header with the biller company as sender
        private XmlElement GetHeaderNode(string BillerCompany)
        {
            // All header values except From and SoftwareVersion are fixed.
            XmlElement header = document.CreateElement("Header");

            // create header nodes
            AppendChildNode(header, "From", BillerCompany);
            AppendChildNode(header, "To", "IPECeBILLServer"); // constant value
            AppendChildNode(header, "UseCase", "CreateybInvoice"); // constant value
            AppendChildNode(header, "SessionID", "1"); // constant value, no session management
            AppendChildNode(header, "Version", "2.0"); // constant value
            AppendChildNode(header, "Status", "0"); // constant value, no session management
            AppendChildNode(header, "SoftwareName", "Nortavex Prime"); // constant value

            // The executing assembly's version is written as its four-part version string.
            string softwareVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            AppendChildNode(header, "SoftwareVersion", softwareVersion);

            return header;
        }

        //----retrieve fields into variables----//
        private string[] invoiceDataFields = new string[]
        {
            "[SalesDocument_Status_Dimension_ID]",
            "[SalesDocument_Company_ID]",
            "[SalesDocument_AddressDeliveryNoteTo_Account_ID]",
            "[SalesDocument_AddressInvoiceTo_Account_ID]",
            "[SalesDocument_Language_Dimension_ID]",
            "[SalesDocument_Date]",
            "[SalesDocument_Currency_ID]",
            "[SalesDocument_YourReference]",
            "[SalesDocument_YourDate]",
            "[SalesDocument_Account_ID]",
            "[SalesDocument_ID]",
            "[SalesDocument_DateStart]",
            "[SalesDocument_DateEnd]",
            "[SalesDocument_DateDue]",
            "[SalesDocument_AdditionalReference]",
            "[SalesDocument_AmountTotal]",
            "[SalesDocument_AmountTax]",
            "[SalesDocument_AmountRoundingDiff]",
            "[Account_EBillProvider_Receiver]", // Debitor number
            "[Account_EBillProvider_Dimension_ID]",
            "[PaymentCondition_DiscountPercent]",
            "[PaymentCondition_DaysNet]"
        };

        /// <summary>
        /// Used in four SELECTs: the invoice's customer account, the sender company account, and
        /// the optional invoice and delivery address accounts. GetAccountAddressNode reads exactly
        /// these columns.
        /// </summary>
        private string[] accountAddressFields = new string[]
        {
            "[Account_IsIndividualAccount]",
            "[Account_Title]",
            "[Account_FirstName]",
            "[Account_LastName]",
            "[Account_Street]",
            "[Account_AddressLine1]",
            "[Account_AddressLine2]",
            "[Account_POBox]",
            "[Account_PostalCode]",
            "[Account_City]",
            "[Account_Country_Dimension_ID]",
            "[Account_Email1]"
        };

        /// <summary>
        /// Combined with the address columns in the sender query; GetIBANNode and
        /// GetSenderPartyNode read these.
        /// </summary>
        private string[] senderCompanyFields = new string[]
        {
            "[BankAccount_BankIdentifierCode]",
            "[BankAccount_Name]",
            "[BankAccount_IBAN]",
            "[Company_VATNumber]"
        };

        /// <summary>
        /// Includes the business-object ID used to filter rows and the tax code ID used to group
        /// the summary's tax details.
        /// </summary>
        private string[] lineItemFields = new string[]
        {
            "[SalesDocumentItem_ID]",
            "[SalesDocumentItem_BOID]",
            "[SalesDocumentItem_Name]",
            "[SalesDocumentItem_Quantity]",
            "[SalesDocumentItem_UnitFactor]",
            "[SalesDocumentItem_Prize]",
            "[SalesDocumentItem_Amount]",
            "[SalesDocumentItem_AmountTax]",
            "[SalesDocumentItem_Reference]",
            "[Product_Group_Dimension_ID]",
            "[ProductVariant_Code]",
            "[ProductVariant_EuropeanArticleNo]",
            "[Taxcode_IsInclusive]",
            "[SalesDocumentItem_Taxcode_ID]",
            "[Taxcode_Percent]",
            "[Unit_UNECE_UOM_Code]"
        };

    }
}
