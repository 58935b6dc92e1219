using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using EBillingStandIn;
using Nortavex.Connectivity.eBilling;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;
using WinForms = System.Windows.Forms;

namespace Nortavex.Business.eBilling.Tests
{
    /// <summary>
    /// An invoice's e-bill sent through the company's e-billing service as the client's factory
    /// makes it, to the SixPaynet stand-in on 127.0.0.1, and its status listed back as the
    /// e-bill invoices' status update asks for it.
    /// </summary>
    public class EBillUploadTests
    {
        /// <summary>
        /// Ids shared between the seeded rows. Invoice is both the item id and SalesDocument_ID,
        /// Provider and Language are dimension ids, and InDebtor is the id the status GUID resolves
        /// to. Report is the invoice's report item, and Connector is the connector whose item is
        /// looked up before the status query.
        /// </summary>
        private const long Company = 10, Provider = 61, Connector = 31, Invoice = 500, Language = 62, InDebtor = 63, Report = 65;
        private const string User = "biller", Password = "secret", Receiver = "41100000000000001";

        /// <summary>
        /// Names both the cached layout file (ReportGuid plus ".rpx") and the report row's
        /// Item_Guid, which ties the row to the file written below.
        /// </summary>
        private const string ReportGuid = "7a1e0c55-0032-4e61-9a10-000000000065";
        /// <summary>
        /// Used for the known columns, the cached object's definition and the seeded report row,
        /// whose values follow this same order; a column added here needs a value there as well.
        /// </summary>
        private static readonly string[] ReportColumns = { "Report_Name", "Report_LayoutHash", "Report_DataBinderClassname", "Report_SQLMaster", "Report_SQLDetail", "Report_PrinterCountOfCopies",
            "Report_BusinessObject_ID", "Report_BusinessSolution_GUID", "Report_Classname", "Report_SecurityGroup_Guid", "Report_Type_Dimension_ID", "Report_Template_Report_PDF_ID", "Report_Template_Report_ID", "Report_AutomationConfigurationXML", "Report_PrinterCode", "Report_PrinterCopyCode", "Report_CaptionKey01", "Report_CaptionKey02", "Report_CaptionKey03" };

        // The invoice's properties that its item reads when it opens.
        private static readonly string[] InvoiceProperties = { "ID", "BOID", "Report_ID", "Company_ID", "BankAccount_ID", "CostUnit_ID", "AccountPaymentDetail_ID", "CompanySite_ID", "Account_ID", "Taxcode_ID", "Status_Dimension_ID", "Edit_Status_Dimension_ID", "AmountTotal", "AmountTax", "AmountRoundingDiff", "AmountRoundingCorrection", "Delivery_Status_Dimension_ID", "Invoice_Status_Dimension_ID" };

        [Fact]
        public void An_invoices_ebill_reaches_the_stand_in_and_its_status_is_listed_back_into_the_store()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            using (var server = new EBillingServer(url, new SixPaynetNetwork(User, Password, new[] { Receiver }), new PostFinanceNetwork(User, Password, "41010000000000001", new[] { Receiver })))
            {
                server.Start();
                // The known columns are built from the same arrays as the object definitions and
                // rows, table-qualified, e.g. terpSalesDocuments.SalesDocument_AmountTotal, so the
                // three stay in step.
                var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpDimensions.Dimension_ID", "terpDimensions.Dimension_BOID", "terpDimensions.Dimension_Code", "terpDimensions.Dimension_Name", "terpReports.Report_ID", "terpReports.Report_BOID" }.Concat(ReportColumns.Select(n => "terpReports." + n)).Concat(InvoiceProperties.Select(n => "terpSalesDocuments.SalesDocument_" + n)).ToArray(), LicenseState.Valid,
                    typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService), typeof(Nortavex.Business.CurrencyCalculator), typeof(OblaTec.BusinessSuite.Sales.Documents.Invoice), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(PrimeEBillServiceFactory), typeof(OblaTec.BW2Browser.Skin.BW2DefaultSkin));
                // The controls of the client's folder, the skin and the user's folders, as the client's start leaves them before it shows a form.
                foreach (var part in new[] { typeof(BusinessItem), typeof(OblaTec.BW2Browser.Skin.BW2DefaultSkin) })
                    typeof(OblaTec.BW2Browser.Forms.Controls).GetMethod("ExtractFile", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance)
                        .Invoke(portal.Application.Controls, new object[] { part.Assembly.Location });
                // Called after the controls are extracted, in the order the client's start uses
                // before it shows a form.
                OblaTec.BW2Browser.Skin.BW2Skin.Instance.InitComplete();
                // CreateDirectory does nothing for a folder that already exists, so repeated runs
                // on one profile don't fail here.
                System.IO.Directory.CreateDirectory(portal.UserPath + "Streams");
                System.IO.Directory.CreateDirectory(portal.TempPath);
                // The e-bill service's login form, as the portal defines it (its layout: one empty page).
                ClientStart.Layouts["13a31cc6-ba0b-49ba-95f5-7a07f228a5f9"] = EmptyFormLayout();
                // BOID 95 uses the same GUID as the layout registered above, which gives the login
                // form its layout.
                ClientStart.BusinessObject(95L, "13a31cc6-ba0b-49ba-95f5-7a07f228a5f9", "Nortavex.Business.eBilling.EBillServiceLoginForm", "");
                // The provider and the language are dimensions, read from the client's cache as the login fills it.
                ClientStart.BusinessObject(96L, "7b0c1e2a-0032-4e61-9a10-0000000000d1", "", "terpDimensions", ("Dimension_ID", "bigint", false), ("Dimension_BOID", "int", false), ("Dimension_Code", "nvarchar", false));
                ClientStart.BusinessObject(97L, "7b0c1e2a-0032-4e61-9a10-0000000000d2", "", "terpDimensions", ("Dimension_ID", "bigint", false), ("Dimension_BOID", "int", false), ("Dimension_Name", "nvarchar", false));
                LoggedInPortal.Rows("Dimension_BOID = 96", "Dimension_ID, Dimension_Code", Provider, "SixPaynet");
                LoggedInPortal.Rows("Dimension_BOID = 97", "Dimension_ID, Dimension_Name", Language, "1");
                // Loads both dimension objects into the cache in one call, so the provider's code
                // and the language name are present before the service is created.
                portal.UpdateCache(new[] { 96L, 97L }, "");
                // Maps the in-debtor status GUID to 63, the status that the invoice row below
                // carries.
                LoggedInPortal.Known(DocumentBase.DocumentStatus.GUID.InDebtor, InDebtor);
                // The company's SixPaynet connector (the provider is a dimension coded SixPaynet) and the invoice to send.
                LoggedInPortal.Rows("FROM [terpExternalConnectors] INNER JOIN", "ExternalConnector_ConfigXML, EBillServiceConnector_ID",
                    "<ServiceDescription><Location URL=\"" + url + "dws\"/><Credentials BillerID=\"41010000000000001\"/></ServiceDescription>", Connector);
                // AmountTotal 108.1 is the line's 100 plus its 8.1 tax. The due date is 30 days
                // after today, with no discount percent or days.
                LoggedInPortal.Rows("FROM [terpSalesDocuments] INNER JOIN [terpAccounts]", "SalesDocument_Status_Dimension_ID, SalesDocument_Language_Dimension_ID, SalesDocument_Company_ID, " +
                    "SalesDocument_Date, SalesDocument_YourReference, SalesDocument_YourDate, SalesDocument_AdditionalReference, SalesDocument_ID, SalesDocument_AmountTotal, SalesDocument_AmountTax, " +
                    "SalesDocument_DateDue, Account_EBillProvider_Dimension_ID, Account_EBillProvider_Receiver, PaymentCondition_DiscountPercent, PaymentCondition_DiscountDays, " +
                    "Account_IsIndividualAccount, Account_LastName, Account_Street, Account_City, Account_State, Account_PostalCode, Account_Country_Dimension_ID",
                    InDebtor, Language, Company, DateTime.Today, "", DateTime.Today, "", Invoice, 108.1m, 8.1m,
                    DateTime.Today.AddDays(30), Provider, Receiver, 0m, (short)0, false, "Muster AG", "Hauptgasse 1", "Bern", "", "3000", 0L);
                // The invoice as the portal defines and opens it: its default report is rendered into the e-bill.
                var invoiceBoid = Nortavex.Business.Constants.Sales.Objects.Invoice.Id;
                // The lines group points, through its last GUID, at business object 99 on
                // terpSalesDocumentsItems.
                ClientStart.Group(98L, Nortavex.Business.Constants.Sales.Groups.Lines.Guid, "Lines", "7b0c1e2a-0032-4e61-9a10-0000000000d3");
                ClientStart.BusinessObject(99L, "7b0c1e2a-0032-4e61-9a10-0000000000d3", "", "terpSalesDocumentsItems");
                // Column types follow the property name: names ending in ID give bigint and names
                // starting with Amount give decimal, e.g. Company_ID gives bigint and AmountTax
                // gives decimal. Every name in InvoiceProperties falls into one of these two
                // cases.
                ClientStart.BusinessObject(invoiceBoid, Nortavex.Business.Constants.Sales.Objects.Invoice.Guid, "OblaTec.BusinessSuite.Sales.Documents.Invoice", "terpSalesDocuments",
                    InvoiceProperties.Select(n => ("SalesDocument_" + n, n.EndsWith("ID") ? "bigint" : n.StartsWith("Amount") ? "decimal" : n.EndsWith("Date") ? "datetime" : "nvarchar", false)).ToArray());
                // The two item lookups are keyed on differently spaced texts, "Item_ID=500" and
                // "Item_ID = 500". One returns only the BOID, the other returns id, BOID and GUID.
                LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID=" + Invoice, "Item_BOID", invoiceBoid);
                LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = " + Invoice, "Item_ID, Item_BOID, Item_Guid", Invoice, invoiceBoid, "8d7c2b1a-0032-4e61-9a10-000000000500");
                // Report id 65 links the invoice to the report row seeded under Report_BOID = 900.
                LoggedInPortal.Rows("FROM terpsalesdocuments WHERE SalesDocument_ID = " + Invoice, "SalesDocument_ID, SalesDocument_BOID, SalesDocument_Report_ID, SalesDocument_Company_ID", Invoice, invoiceBoid, Report, Company);
                // The invoice's report as the portal caches it, its layout as the last download left it.
                var layout = "<Report Name=\"Invoice\" PrintWidth=\"6\"><Section Type=\"Detail\" Name=\"Detail\" Height=\"0.3\"><Control Type=\"TextBox\" Name=\"t1\" Left=\"0\" Top=\"0\" Width=\"2\" Height=\"0.25\" DataField=\"Detail.SalesDocument_ID\"></Control></Section></Report>";
                // The layout is written under both the built path and its forward-slash form, so
                // it is found whichever separator the lookup uses.
                var file = OblaTec.BusinessSuite.Reports.ReportEngine.GetDownloadFolder(portal) + ReportGuid + ".rpx";
                foreach (var name in new[] { file, file.Replace('\\', '/') })
                {
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(name));
                    System.IO.File.WriteAllText(name, layout);
                }
                ClientStart.CachedObject(900L, "c056d7b0-5fdc-4404-a16e-4de358242596", "terpReports", ReportColumns);
                // The layout hash is computed from the same text written to disk, so the row's
                // hash agrees with the cached file. After Item_ID and Item_Guid the values follow
                // ReportColumns, with SQLDetail selecting invoice 500 and a copy count of "1".
                LoggedInPortal.Rows("Report_BOID = 900", "Item_ID, Item_Guid, " + string.Join(", ", ReportColumns), Report, ReportGuid, "Invoice", OblaTec.BusinessSuite.Reports.DefinitionBase.GetLayoutHash(layout),
                    typeof(OblaTec.BusinessSuite.Reports.ActiveReport.DataBinder).FullName, "", "SELECT * FROM terpsalesdocuments WHERE SalesDocument_ID = " + Invoice, "1",
                    "", "", "", "", "", "", "", "", "", "", "", "", "");
                // Loads the report row into the cache, as the dimension update above does for its
                // rows.
                portal.UpdateCache(new[] { 900L }, "");
                // The base currency (a registry entry naming the currency item), as the login leaves it.
                ((System.Collections.Hashtable)LoggedInPortal.Field(portal, "m_htRegCache"))["4728a913-5fc4-4de4-809e-891e87dceb92." + portal.User.ID] = "9e3f0c2a-0032-4e61-9a10-000000000066";
                LoggedInPortal.Known("9e3f0c2a-0032-4e61-9a10-000000000066", 66L);
                LoggedInPortal.Rows("FROM terpCurrencies WHERE Currency_BOID", "Currency_ID, Currency_Code, Currency_ExchangeBasis, Currency_Rounding, Currency_PurchaseMod, Currency_SalesMod, Currency_PurchaseTaxMod, Currency_SalesTaxMod",
                    66L, "CHF", 1m, (short)5, 1m, 1m, 1m, 1m);
                // The company's own address and sales bank account; one line at 8.1 %.
                LoggedInPortal.Rows("FROM [terpCompanies] INNER JOIN [terpAccounts]", "Company_VATNumber, BankAccount_DepSlipNumber1, BankAccount_Number, BankAccount_BankIdentifierCode, BankAccount_IBAN, " +
                    "Account_IsIndividualAccount, Account_LastName, Account_Street, Account_City, Account_State, Account_PostalCode, Account_Country_Dimension_ID",
                    "CHE-123.456.789 MWST", "010001628", "01-162-8", "POFICHBEXXX", "CH9300762011623852957", false, "Beispiel GmbH", "Bahnhofstrasse 2", "Zürich", "", "8001", 0L);
                // One line of 100 at 8.1 % gives 8.1 tax, matching the invoice's 108.1 total.
                LoggedInPortal.Rows("FROM [terpSalesDocumentsItems] INNET JOIN [terpTaxcodes]", "SalesDocumentItem_Amount, SalesDocumentItem_AmountTax, SalesDocumentItem_Taxcode_ID, Taxcode_Percent",
                    100m, 8.1m, 64L, 8.1m);

                // Created through the factory registry for company 10 and provider 61, the same
                // way the client creates the service.
                var service = EBillServiceFactoryManager.GetEBillServiceFactory().CreateEBillService(Company, Provider);
                // The user answers the login form the service shows for its credentials.
                WinForms.Application.Idle += AnswerLogin;
                try
                {
                    service.UploadInvoice(Invoice);
                }
                finally
                {
                    // Removed in finally, even if the upload throws, so that no later form in the
                    // same process gets answered automatically.
                    WinForms.Application.Idle -= AnswerLogin;
                }

                var delivered = Assert.Single(server.SixPaynet.Delivered.Values);
                Assert.Contains("<Pid>" + Receiver + "</Pid>", Encoding.UTF8.GetString(delivered));
                // The upload records the sent bill in terpEBillServiceInvoices, and the status
                // update below later changes that record.
                Assert.Contains(LoggedInPortal.Statements, st => st.Contains("INSERT INTO [terpEBillServiceInvoices]"));

                // The status listed back, as the e-bill invoices' status update asks for it (the connector item locked meanwhile); the factory writes it to the store.
                ClientStart.BusinessObject(101L, "7b0c1e2a-0032-4e61-9a10-0000000000d5", "", "terpEBillServiceConnectors");
                // Gives connector item 31 the BOID 101 defined just above, so the connector can be
                // resolved while the status query runs.
                LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID=" + Connector, "Item_BOID", 101L);
                GetInvoiceStatusesCompletedEventArgs listed = null;
                service.GetInvoiceStatusesCompleted += (s, e) => listed = e;
                // Returns at once; the result arrives through the GetInvoiceStatusesCompleted
                // handler attached above.
                service.GetInvoiceStatusesAsync(new[] { Invoice });
                // DoEvents pumps the WinForms queue every 10 ms so the completion can be raised on
                // this thread. After 30 seconds the loop gives up, listed stays null and the
                // checks below fail.
                for (var until = DateTime.Now.AddSeconds(30); listed == null && DateTime.Now < until; Thread.Sleep(10))
                    WinForms.Application.DoEvents();
                // Error is checked before Result because reading Result of a failed event-based
                // operation throws instead of returning.
                Assert.Null(listed?.Error);
                Assert.NotNull(listed.Result);
                Assert.Contains(LoggedInPortal.Statements, st => st.Contains("UPDATE [terpEBillServiceInvoices]"));
            }
        }

        /// <summary>A form layout (version 19) whose one container holds a page without controls.</summary>
        private static byte[] EmptyFormLayout()
        {
            // Each Write appends in a fixed order that the layout reader consumes in turn. Ints
            // take four little-endian bytes, bools and bytes take one byte, and strings carry a
            // length prefix, so any added, removed or reordered write shifts every field after it.
            var ms = new System.IO.MemoryStream();
            var bw = new System.IO.BinaryWriter(ms);
            bw.Write(19); bw.Write(1);
            foreach (var b in new[] { true, true, false, true, true, true, true, true, false })
                bw.Write(b);
            bw.Write((byte)0); bw.Write("");
            foreach (var n in new[] { 800, 600, 400, 300 })
                bw.Write(n);
            bw.Write(""); bw.Write(""); bw.Write("");
            bw.Write(false);
            bw.Write(4); bw.Write(true); bw.Write(true); bw.Write(false);
            bw.Write(3); bw.Write(""); bw.Write((byte)0); bw.Write(0);
            bw.Write(0);
            for (var i = 0; i < 5; i++)
                bw.Write(false);
            // Flushed before ToArray so that nothing is left buffered in the writer.
            bw.Flush();
            return ms.ToArray();
        }

        /// <summary>
        /// Every open BW2Form gets the credentials and an OK result. The forms are copied with
        /// ToList because a form may close while it is answered, and that would change OpenForms
        /// during the walk.
        /// </summary>
        private static void AnswerLogin(object sender, EventArgs e)
        {
            foreach (var form in WinForms.Application.OpenForms.OfType<OblaTec.BW2Browser.Forms.BW2Form>().ToList())
            {
                var login = form.MainHost.BusinessItem;
                login.Properties["EBillServiceLoginForm_Username"].Value = User;
                login.Properties["EBillServiceLoginForm_Password"].Value = Password;
                login.DialogResult = BusinessItem.BW2DialogResult.OK;
            }
        }
    }
}
