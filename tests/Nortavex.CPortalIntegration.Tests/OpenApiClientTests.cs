/*
 * Exercises the generated portal client against a local CPortalServer over real HTTP. It covers
 * create and read, tag replacement, upload and download, filtered listing, error replies, and how
 * CPortalIntegrationException turns an error body into a message. xUnit builds a fresh instance
 * for each test, so each test gets its own server on its own free port and its own HttpClient, and
 * Dispose releases both afterwards. The client's async calls are blocked on with Result or Wait,
 * and Unwrap strips the AggregateException that Wait adds so the ApiException can be asserted
 * directly.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using CPortalStandIn;
using OblaTec.BW2Browser.Transport;
using Xunit;

namespace Nortavex.CPortalIntegration.Tests
{
    public sealed class OpenApiClientTests : IDisposable
    {
        private const string Token = "test-token";
        private readonly CPortalServer server;
        private readonly HttpClient httpClient = new HttpClient();
        private readonly OpenApiClient client;

        public OpenApiClientTests()
        {
            // Port 0 lets the OS choose a free port; stopping the listener frees it for the server
            // started below.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            string baseUrl = "http://127.0.0.1:" + port + "/";
            server = new CPortalServer(baseUrl, Token);
            server.Start();
            // The client gets the same token the server expects, so requests pass authorization
            // unless a test builds a client with another token.
            client = new OpenApiClient(new CPortalConnectionSettings { BaseUrl = baseUrl, Token = Token }, httpClient, null);
        }

        public void Dispose()
        {
            // HttpClient is disposed before the server, because the two share nothing that needs a
            // particular order.
            httpClient.Dispose();
            server.Dispose();
        }

        [Fact]
        public void UpsertedDocumentIsReadBackWithTheBearerToken()
        {
            var created = client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Offer", Type = ".docx", Subject = "Offer 2026" }).Result;

            // The document is read back by the id returned from the upsert, and the server records
            // the last Authorization header it saw.
            var document = client.ApiV1PrimeDocumentGetPrimeDocumentAsync(created.Id).Result;

            Assert.Equal(created.Id, document.Id);
            Assert.Equal(created.Guid, document.Guid);
            Assert.Equal("Offer", document.Name);
            Assert.Equal(".docx", document.Type);
            Assert.Equal("Offer 2026", document.Subject);
            // The token travels as a bearer token, so the header is "Bearer " followed by it.
            Assert.Equal("Bearer " + Token, server.LastAuthorization);
        }

        [Fact]
        public void TagsAreReplacedAndListedWithTheirNames()
        {
            var created = client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Contract" }).Result;

            // Tag ids 1 and 3 replace the document's tags, and listing returns them with names.
            client.ApiV1PrimeDocumentUpsertDocumentTagAsync(new UpsertDocumentTagCommand { DocumentId = created.Id, TagIds = new[] { 1, 3 } }).Wait();
            var tags = client.ApiV1PrimeDocumentGetTagsAsync(created.Id).Result;

            // The order of listed tags is not relied on, so they are sorted by id before comparing
            // names.
            Assert.Equal(new[] { "Contract", "Invoice" }, tags.OrderBy(t => t.Id).Select(t => t.Name).ToArray());
        }

        [Fact]
        public void UploadedContentDownloadsWithItsLength()
        {
            var created = client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Notes" }).Result;
            var bytes = Encoding.UTF8.GetBytes("Minutes of the meeting");

            using (var stream = new MemoryStream(bytes))
            {
                client.ApiV1PrimeDocumentUploadContentAsync(created.Id, new FileParameter(stream, "notes.txt")).Wait();
            }

            // Download goes by the document's Guid, not its numeric id; the response is disposed
            // after its stream has been copied.
            using (var response = client.ApiV1PrimeDocumentDownloadPrimeDocumentAsync(created.Guid).Result)
            using (var copy = new MemoryStream())
            {
                response.Stream.CopyTo(copy);
                Assert.Equal(bytes, copy.ToArray());
                // The Content-Length header must equal the uploaded byte count, 22 for this text.
                Assert.Equal(bytes.Length.ToString(), response.Headers["Content-Length"].Single());
            }
        }

        [Fact]
        public void ListedDocumentsAreNarrowedByTheQuerysFilters()
        {
            // Two documents are created with flag dimensions 5 and 6, and only the first receives
            // content, three bytes.
            var offer = client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Offer", FlagDimensionId = 5 }).Result;
            client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand { Name = "Contract", FlagDimensionId = 6 }).Wait();
            using (var stream = new MemoryStream(new byte[] { 1, 2, 3 }))
            {
                client.ApiV1PrimeDocumentUploadContentAsync(offer.Id, new FileParameter(stream, "offer.docx")).Wait();
            }

            var flagged = client.ApiV1PrimeDocumentGetPrimeDocumentsAsync(new GetPrimeDocumentsQuery
            {
                Filters = new IPrimeDocumentFilter[] { new OpenAPIs.FilterForMultiLong("Flag", new long[] { 5 }) },
                Status = PrimeDocumentStatus.Active,
            }).Result;
            var deleted = client.ApiV1PrimeDocumentGetPrimeDocumentsAsync(new GetPrimeDocumentsQuery { Status = PrimeDocumentStatus.Deleted }).Result;

            // Filtering on flag 5 among active documents leaves only "Offer", and its size
            // reflects the three uploaded bytes; nothing was deleted, so the deleted list is
            // empty.
            Assert.Equal(new[] { "Offer:3" }, flagged.Select(d => d.Name + ":" + d.SizeInBytes));
            Assert.Empty(deleted);
        }

        [Fact]
        public void ErrorRepliesThrowApiExceptionWithStatusAndBody()
        {
            // An unknown id gives 404 with the reason in the response body.
            var notFound = Assert.Throws<ApiException>(() => Unwrap(() => client.ApiV1PrimeDocumentGetPrimeDocumentAsync(4711).Wait()));
            Assert.Equal(404, notFound.StatusCode);
            Assert.Contains("There is no document 4711.", notFound.Response);

            // An upsert with no name is refused with 400 and a validation message.
            var invalid = Assert.Throws<ApiException>(() => Unwrap(() => client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand()).Wait()));
            Assert.Equal(400, invalid.StatusCode);
            Assert.Contains("The document needs a name.", invalid.Response);

            // The portal's reply becomes the message shown to the user: the detail, else the
            // validation messages of all fields.
            Assert.Equal("There is no document 4711.", Exceptions.CPortalIntegrationException.Create(notFound).Message);
            Assert.Equal("The document needs a name.", Exceptions.CPortalIntegrationException.Create(invalid).Message);

            // A client with the wrong token against the same server gets 401.
            var unauthorized = new OpenApiClient(new CPortalConnectionSettings { BaseUrl = client.BaseUrl, Token = "wrong" }, httpClient, null);
            var refused = Assert.Throws<ApiException>(() => Unwrap(() => unauthorized.ApiV1PrimeDocumentGetPrimeDocumentAsync(1).Wait()));
            Assert.Equal(401, refused.StatusCode);
        }

        [Fact]
        public void AProblemWithNoDetailAndNoFieldMessagesShowsItsTitle()
        {
            // The body has a title but no detail and an empty errors object, so Create falls back
            // to the title.
            var conflict = new ApiException("HTTP 409", 409, "{\"title\":\"The document is checked out.\",\"status\":409,\"errors\":{}}", null, null);

            Assert.Equal("The document is checked out.", Exceptions.CPortalIntegrationException.Create(conflict).Message);
        }

        /// <summary>
        /// Wait wraps failures in AggregateException; rethrowing the first inner exception lets
        /// Assert.Throws match ApiException exactly.
        /// </summary>
        private static void Unwrap(Action action)
        {
            try
            {
                action();
            }
            catch (AggregateException e)
            {
                throw e.InnerException;
            }
        }
    }
}
