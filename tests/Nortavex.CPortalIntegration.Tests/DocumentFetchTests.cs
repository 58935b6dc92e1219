/*
 * Runs a document round trip against a local portal server on a free loopback port. It starts the
 * client and declares the item and document business objects, then points the portal connection
 * settings at the server and creates and uploads a text document through the generated client. It
 * then loads that document into a DocumentModel and asks FileService for a local copy. The test
 * passes when the copy's text matches what was uploaded. Every async call is blocked on with
 * Result or Wait, so the steps run strictly in order.
 */
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CPortalStandIn;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.CPortalIntegration.DocumentManagement;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Transport;
using OblaTec.BW2Global;
using Xunit;
using Objects = Nortavex.Business.Constants.DocumentManagement.Objects;

namespace Nortavex.CPortalIntegration.Tests
{
    /// <summary>A customer-portal document fetched back behind the login, as the document form's commands do.</summary>
    public class DocumentFetchTests
    {
        [Fact]
        public void A_customer_portal_document_is_fetched_back_to_a_local_file()
        {
            // Port 0 makes the OS pick a free port; the listener is stopped at once so the server
            // can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var baseUrl = "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/";
            listener.Stop();
            using (var server = new CPortalServer(baseUrl, "token"))
            {
                server.Start();
                // Starts the client with three item columns, a valid license state and the listed
                // service types; the returned portal is what DocumentModel and the attachment
                // manager are built on.
                var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid" }, LicenseState.Valid,
                    typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService), typeof(OblaTec.BusinessSuite.Documents.DocumentAttachmentManager),
                    typeof(ICPortalConnection));
                // The document form's item and the document's properties, as the portal defines them.
                ClientStart.BusinessObject(97L, "a2afab7c-797d-4741-8a90-f8db5eb1582e", "", "tbw2Items");
                // Each column gets the "Document_" prefix and a SQL type derived from its name,
                // tested in this order: ending in "ID" gives bigint, then "Date" gives datetime,
                // then "Archive", an "Active" or "Save" ending or an "Is" start gives bit, and
                // anything else nvarchar. So "Flag_Dimension_ID" is bigint, "Web_Active" is bit
                // and "Lock_Computer" is nvarchar.
                ClientStart.BusinessObject(98L, Objects.Document.Guid, "", "terpDocuments", new[] { "ID", "BOID", "Name", "Type", "Subject", "Description", "Version", "Size",
                    "Flag_Dimension_ID", "Priority_Dimension_ID", "Private_Dimension_ID", "Language_Dimension_ID", "Archive", "Versions_AutoSave", "Personnel_ID", "Lock_User_ID",
                    "Lock_Date", "Lock_Computer", "Revision", "Creation_User_ID", "Creation_Date", "Modification_User_ID", "Modification_Date", "SerialLetter_Status_Dimension_ID",
                    "Web_Active", "IsAttachment" }.Select(n => ("Document_" + n, n.EndsWith("ID") ? "bigint" : n.EndsWith("Date") ? "datetime" : n == "Archive" || n.EndsWith("Active") || n.StartsWith("Is") || n.EndsWith("Save") ? "bit" : "nvarchar", false)).ToArray());
                // What the login fills in for the customer portal; the document folders the explorer sets up.
                var settings = ContainerFactory.GetItem<CPortalConnectionSettings>();
                // The settings must be filled in before the connection's Client is read, because a
                // connection without a BaseUrl is not configured and its Client throws.
                settings.BaseUrl = baseUrl;
                settings.Token = "token";
                portal.Application.FileManager.AttachmentManager = new OblaTec.BusinessSuite.Documents.DocumentAttachmentManager(portal);
                var client = ContainerFactory.GetItem<ICPortalConnection>().Client;
                // Creating and uploading go straight through the client, so the portal already
                // holds the document and its content when DocumentModel loads it by its id.
                var created = client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Offer", Type = ".txt" }).Result;
                using (var content = new MemoryStream(Encoding.UTF8.GetBytes("Offer 2026")))
                    client.ApiV1PrimeDocumentUploadContentAsync(created.Id, new FileParameter(content, "Offer.txt")).Wait();

                var document = new DocumentModel(portal, created.Id);
                document.LoadDocument().Wait();
                // GetCopy returns the path of a local file holding the downloaded content, which
                // is then read back as UTF-8 text.
                var file = ContainerFactory.GetItem<FileService>().GetCopy(document, CancellationToken.None).Result;

                Assert.Equal("Offer 2026", File.ReadAllText(file));
            }
        }
    }
}
