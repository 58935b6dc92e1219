/*
 * Sends every portal call through one request path: each public method only builds a relative
 * address, picks a verb and hands the body to SendAsync, to its generic twin, or to DownloadAsync.
 * SendRequestAsync joins that address to settings.BaseUrl, asks for JSON, adds the bearer token
 * when one is set, and attaches the body either as the multipart content made by CreateFileContent
 * or as serialized JSON. EnsureSuccessAsync turns any reply outside 2xx into an ApiException with
 * the status, body text and merged headers. JSON replies are buffered and disposed within the
 * call, while downloads pass the open reply to a FileResponse that the caller disposes.
 */
using OblaTec.BW2Browser.Transport;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration
{
    /// <summary>
    /// Client of the customer portal's REST API. Every call goes to
    /// {BaseUrl}/api/v1/{Controller}/{Action}: commands and queries are posted as JSON, single
    /// ids travel in the path, files as multipart content. A reply outside 2xx throws
    /// <see cref="ApiException"/> carrying the status and the body.
    /// </summary>
    public partial class OpenApiClient
    {
        /// <summary>
        /// Read on every request, BaseUrl and Token included, rather than copied here, so the
        /// values in force at send time are used.
        /// </summary>
        private readonly CPortalConnectionSettings settings;
        /// <summary>
        /// Used for every call and never disposed in this class.
        /// </summary>
        private readonly HttpClient httpClient;
        private readonly ITimeService timeService;

        /// <summary>
        /// No argument is checked; a null settings shows up only at the first request, when BaseUrl
        /// is read.
        /// </summary>
        public OpenApiClient(CPortalConnectionSettings settings, HttpClient httpClient, ITimeService timeService)
        {
            this.settings = settings;
            this.httpClient = httpClient;
            this.timeService = timeService;
        }

        /// <summary>
        /// Reads through to settings each time, so it follows any change to the settings object.
        /// </summary>
        public string BaseUrl
        {
            get { return settings.BaseUrl; }
        }

        #region PrimeDocument

        public Task<GetPrimeDocumentResponse> ApiV1PrimeDocumentGetPrimeDocumentAsync(int id, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The id is formatted with the invariant culture so the path holds plain digits under
            // any thread culture: id 42 gives api/v1/PrimeDocument/GetPrimeDocument/42. The null
            // body leaves the GET without content.
            return SendAsync<GetPrimeDocumentResponse>(HttpMethod.Get, "api/v1/PrimeDocument/GetPrimeDocument/" + id.ToString(CultureInfo.InvariantCulture), null, cancellationToken);
        }

        /// <summary>
        /// The query is the POST body, so its filters reach the portal as JSON objects rather than
        /// as path or query segments.
        /// </summary>
        public Task<ICollection<GetPrimeDocumentResponse>> ApiV1PrimeDocumentGetPrimeDocumentsAsync(GetPrimeDocumentsQuery body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<ICollection<GetPrimeDocumentResponse>>(HttpMethod.Post, "api/v1/PrimeDocument/GetPrimeDocuments", body, cancellationToken);
        }

        public Task<GetAllowedOperationsResponse> ApiV1PrimeDocumentGetAllowedOperationsAsync(int id, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The reply's flags arrive as one number; see DocumentOperations for testing them.
            return SendAsync<GetAllowedOperationsResponse>(HttpMethod.Get, "api/v1/PrimeDocument/GetAllowedOperations/" + id.ToString(CultureInfo.InvariantCulture), null, cancellationToken);
        }

        public Task<GetCommentCountResponse> ApiV1PrimeDocumentGetCommentCountAsync(int id, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<GetCommentCountResponse>(HttpMethod.Get, "api/v1/PrimeDocument/GetCommentCount/" + id.ToString(CultureInfo.InvariantCulture), null, cancellationToken);
        }

        /// <summary>
        /// Unlike Document/GetDocumentTags below, which posts a query body, this endpoint takes the
        /// id in the path and has its own reply type.
        /// </summary>
        public Task<ICollection<GetPrimeDocumentTagsResponse>> ApiV1PrimeDocumentGetTagsAsync(int id, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<ICollection<GetPrimeDocumentTagsResponse>>(HttpMethod.Get, "api/v1/PrimeDocument/GetTags/" + id.ToString(CultureInfo.InvariantCulture), null, cancellationToken);
        }

        public Task<GetPrimeDocumentDefaultSecurityResponse> ApiV1PrimeDocumentGetPrimeDocumentDefaultSecurityAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<GetPrimeDocumentDefaultSecurityResponse>(HttpMethod.Get, "api/v1/PrimeDocument/GetPrimeDocumentDefaultSecurity", null, cancellationToken);
        }

        public Task<UpsertDocumentResponse> ApiV1PrimeDocumentUpsertDocumentAsync(UpsertDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The command goes as JSON and the reply is parsed into UpsertDocumentResponse.
            return SendAsync<UpsertDocumentResponse>(HttpMethod.Post, "api/v1/PrimeDocument/UpsertDocument", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentUpsertDocumentTagAsync(UpsertDocumentTagCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            // Methods returning a bare Task use the non-generic SendAsync: the call fails only on
            // a non-2xx status, and any reply body is discarded unread.
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/UpsertDocumentTag", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentAddDocumentRelationAsync(AddDocumentRelationCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/AddDocumentRelation", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentRemoveDocumentRelationAsync(RemoveDocumentRelationCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/RemoveDocumentRelation", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentUpdateDocumentSecurityAsync(UpdateDocumentSecurityCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/UpdateDocumentSecurity", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentCheckoutDocumentAsync(CheckoutDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/CheckoutDocument", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentUndoCheckoutDocumentAsync(UndoCheckoutDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/UndoCheckoutDocument", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentChangeDocumentPublicationStatusAsync(ChangeDocumentPublicationStatusCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/ChangeDocumentPublicationStatus", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentSendToRecycleBinAsync(SendDocumentToRecycleBinCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/SendToRecycleBin", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentRestoreFromRecycleBinAsync(RestoreDocumentFromRecycleBinCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/RestoreFromRecycleBin", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentDeleteForeverAsync(DeleteDocumentForeverCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/DeleteForever", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentSendToArchiveAsync(SendToArchiveDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/SendToArchive", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentRestoreFromArchiveAsync(RestoreFromArchiveDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/RestoreFromArchive", body, cancellationToken);
        }

        /// <summary>Returns the id of the copy.</summary>
        public Task<int> ApiV1PrimeDocumentCopyDocumentAsync(CopyDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The body is read as a bare JSON number: a reply of 17 yields 17, and text that isn't
            // a number throws ApiException wrapping the JsonException.
            return SendAsync<int>(HttpMethod.Post, "api/v1/PrimeDocument/CopyDocument", body, cancellationToken);
        }

        /// <summary>Returns the id of the e-mail created with the document attached.</summary>
        public Task<int> ApiV1PrimeDocumentCreateEmailWithDocumentAsync(CreateEmailWithDocumentCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<int>(HttpMethod.Post, "api/v1/PrimeDocument/CreateEmailWithDocument", body, cancellationToken);
        }

        /// <summary>Returns the id of the e-mail created with the document attached as PDF.</summary>
        public Task<int> ApiV1PrimeDocumentCreateEmailWithPdfAsync(CreateEmailWithPdfCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<int>(HttpMethod.Post, "api/v1/PrimeDocument/CreateEmailWithPdf", body, cancellationToken);
        }

        public Task ApiV1PrimeDocumentUploadContentAsync(int id, FileParameter file, CancellationToken cancellationToken = default(CancellationToken))
        {
            // CreateFileContent builds multipart content, which SendRequestAsync recognizes as
            // HttpContent and sends as it is instead of serializing it to JSON.
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/UploadContent/" + id.ToString(CultureInfo.InvariantCulture), CreateFileContent(file), cancellationToken);
        }

        public Task ApiV1PrimeDocumentReplaceContentAsync(int id, FileParameter file, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/PrimeDocument/ReplaceContent/" + id.ToString(CultureInfo.InvariantCulture), CreateFileContent(file), cancellationToken);
        }

        /// <summary>A null lockGuid leaves the parameter out of the address.</summary>
        public Task ApiV1PrimeDocumentCheckInDocumentAsync(int id, Guid? lockGuid, FileParameter file, CancellationToken cancellationToken = default(CancellationToken))
        {
            var url = "api/v1/PrimeDocument/CheckInDocument/" + id.ToString(CultureInfo.InvariantCulture);
            // The guid is written in its default hyphenated form, which holds only hex digits and
            // hyphens, so escaping leaves it unchanged. Without a lockGuid, id 7 gives
            // CheckInDocument/7 with no query string.
            if (lockGuid != null)
            {
                url += "?lockGuid=" + Uri.EscapeDataString(lockGuid.Value.ToString());
            }

            return SendAsync(HttpMethod.Post, url, CreateFileContent(file), cancellationToken);
        }

        /// <summary>The caller disposes the returned response, which holds the open content stream.</summary>
        public Task<FileResponse> ApiV1PrimeDocumentDownloadPrimeDocumentAsync(Guid? guid, CancellationToken cancellationToken = default(CancellationToken))
        {
            var url = "api/v1/PrimeDocument/DownloadPrimeDocument";
            // A null guid sends the request with no query string at all.
            if (guid != null)
            {
                url += "?guid=" + Uri.EscapeDataString(guid.Value.ToString());
            }

            // Streams instead of buffering, so the file is not held in memory; the reply stays
            // open inside the returned FileResponse.
            return DownloadAsync(url, cancellationToken);
        }

        public Task<FileResponse> ApiV1PrimeDocumentDownloadDocumentCsvDataSourceAsync(int id, CancellationToken cancellationToken = default(CancellationToken))
        {
            return DownloadAsync("api/v1/PrimeDocument/DownloadDocumentCsvDataSource/" + id.ToString(CultureInfo.InvariantCulture), cancellationToken);
        }

        #endregion

        #region Document, Dwa, Favorite

        public Task<ICollection<GetDocumentTagsResponse>> ApiV1DocumentGetDocumentTagsAsync(GetDocumentTagsQuery body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync<ICollection<GetDocumentTagsResponse>>(HttpMethod.Post, "api/v1/Document/GetDocumentTags", body, cancellationToken);
        }

        public Task<CreateWebLinkResponse> ApiV1DwaCreateWebLinkAsync(CreateWebLinkCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The reply carries the new web access id and the link text.
            return SendAsync<CreateWebLinkResponse>(HttpMethod.Post, "api/v1/Dwa/CreateWebLink", body, cancellationToken);
        }

        public Task ApiV1FavoriteAddAsync(AddFavoriteCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/Favorite/Add", body, cancellationToken);
        }

        public Task ApiV1FavoriteRemoveAsync(RemoveFavoriteCommand body, CancellationToken cancellationToken = default(CancellationToken))
        {
            return SendAsync(HttpMethod.Post, "api/v1/Favorite/Remove", body, cancellationToken);
        }

        #endregion

        #region Transport

        private async Task SendAsync(HttpMethod method, string relativeUrl, object body, CancellationToken cancellationToken)
        {
            // ResponseContentRead makes the task finish only after the whole body is buffered, so
            // disposing the reply at the end of the block loses nothing.
            using (var response = await SendRequestAsync(method, relativeUrl, body, HttpCompletionOption.ResponseContentRead, cancellationToken).ConfigureAwait(false))
            {
                // The body is read only when the status fails, for the exception; on success it is
                // dropped.
                await EnsureSuccessAsync(response).ConfigureAwait(false);
            }
        }

        private async Task<T> SendAsync<T>(HttpMethod method, string relativeUrl, object body, CancellationToken cancellationToken)
        {
            using (var response = await SendRequestAsync(method, relativeUrl, body, HttpCompletionOption.ResponseContentRead, cancellationToken).ConfigureAwait(false))
            {
                await EnsureSuccessAsync(response).ConfigureAwait(false);

                // A reply with no content object gives null text here rather than an exception.
                var text = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                try
                {
                    // Json.NET maps the text onto T, e.g. a JSON array onto
                    // ICollection<GetPrimeDocumentResponse>, which it fills as a List.
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(text);
                }
                catch (Newtonsoft.Json.JsonException exception)
                {
                    // Only JSON errors are wrapped. The exception here carries the 2xx status that
                    // passed EnsureSuccessAsync and the unreadable text as Response, so StatusCode
                    // alone doesn't tell a failed status from a bad body.
                    throw new ApiException("Could not deserialize the response body.", (int)response.StatusCode, text, GetHeaders(response), exception);
                }
            }
        }

        private async Task<FileResponse> DownloadAsync(string relativeUrl, CancellationToken cancellationToken)
        {
            // ResponseHeadersRead completes once the headers arrive and leaves the body on the
            // connection, so the reply can't sit in a using block: it must outlive this method
            // inside FileResponse.
            var response = await SendRequestAsync(HttpMethod.Get, relativeUrl, null, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(false);
            try
            {
                // A failed status throws before any stream is taken, and the catch below disposes
                // the reply.
                await EnsureSuccessAsync(response).ConfigureAwait(false);
                var stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
                // The reply goes in as the FileResponse's disposable, so from here on disposing
                // the FileResponse is what closes it.
                return new FileResponse((int)response.StatusCode, GetHeaders(response), stream, response);
            }
            catch
            {
                // Runs for any failure, status or stream; the bare throw rethrows the original
                // exception with its stack trace.
                response.Dispose();
                throw;
            }
        }

        private Task<HttpResponseMessage> SendRequestAsync(HttpMethod method, string relativeUrl, object body, HttpCompletionOption completionOption, CancellationToken cancellationToken)
        {
            // All trailing slashes of BaseUrl are trimmed and exactly one is added, so a BaseUrl
            // ending in "/portal//" and one ending in "/portal" both lead to
            // ".../portal/api/v1/...". UriKind.Absolute makes a relative or malformed BaseUrl
            // throw UriFormatException before anything is sent.
            var request = new HttpRequestMessage(method, new Uri(BaseUrl.TrimEnd('/') + "/" + relativeUrl, UriKind.Absolute));
            // JSON is asked for on every call, downloads included.
            request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            // A null or empty token sends the request with no Authorization header at all.
            if (!string.IsNullOrEmpty(settings.Token))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", settings.Token);
            }

            // Prebuilt content, such as CreateFileContent's multipart, is attached unchanged; this
            // test must come before the JSON branch, which would otherwise serialize the content
            // object itself.
            var content = body as HttpContent;
            if (content != null)
            {
                request.Content = content;
            }
            else if (body != null)
            {
                // Any other non-null body is serialized by Json.NET and sent as UTF-8 JSON; a null
                // body, as on the GET calls, leaves the request without content.
                request.Content = new StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
            }

            // The completion option passed in decides whether the returned task waits for the
            // whole body or only for the headers.
            return httpClient.SendAsync(request, completionOption, cancellationToken);
        }

        private static HttpContent CreateFileContent(FileParameter file)
        {
            var content = new MultipartFormDataContent();
            // The stream is wrapped, not copied, and is read only when the request is sent.
            var streamContent = new StreamContent(file.Data);
            // A missing content type becomes application/octet-stream; a ContentType that isn't a
            // valid media type makes Parse throw FormatException before any request is made.
            streamContent.Headers.ContentType = MediaTypeHeaderValue.Parse(file.ContentType ?? "application/octet-stream");
            // The part is always named "file", and a missing file name also becomes "file".
            content.Add(streamContent, "file", file.FileName ?? "file");
            return content;
        }

        private static async Task EnsureSuccessAsync(HttpResponseMessage response)
        {
            // IsSuccessStatusCode covers 200 through 299; any other status ends in ApiException.
            if (response.IsSuccessStatusCode)
            {
                return;
            }

            // The body is read as text for the exception: a reply of 404 gives a message ending
            // "(404)." followed by the status and up to 512 characters of the body.
            var text = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            throw new ApiException("The HTTP status code of the response was not expected (" + (int)response.StatusCode + ").", (int)response.StatusCode, text, GetHeaders(response), null);
        }

        private static IReadOnlyDictionary<string, IEnumerable<string>> GetHeaders(HttpResponseMessage response)
        {
            // Keys compare without case, so "content-type" and "Content-Type" find the same entry.
            var headers = new Dictionary<string, IEnumerable<string>>(StringComparer.OrdinalIgnoreCase);
            foreach (var header in response.Headers)
            {
                headers[header.Key] = header.Value;
            }

            if (response.Content != null)
            {
                // Content headers such as Content-Type are copied after the reply headers, so on a
                // shared name the content's values win.
                foreach (var header in response.Content.Headers)
                {
                    headers[header.Key] = header.Value;
                }
            }

            return headers;
        }

        #endregion
    }

    /// <summary>A reply of the portal API outside 2xx, with its status, body and headers.</summary>
    public class ApiException : Exception
    {
        /// <summary>
        /// The message shows at most the first 512 characters of the body while Response keeps it
        /// whole: a 2,000-character body is cut to 512 in Message, and a null body shows as
        /// "(null)".
        /// </summary>
        public ApiException(string message, int statusCode, string response, IReadOnlyDictionary<string, IEnumerable<string>> headers, Exception innerException)
            : base(message + "\n\nStatus: " + statusCode + "\nResponse: \n" + (response == null ? "(null)" : response.Substring(0, Math.Min(response.Length, 512))), innerException)
        {
            StatusCode = statusCode;
            Response = response;
            Headers = headers;
        }

        public int StatusCode { get; private set; }

        public string Response { get; private set; }

        public IReadOnlyDictionary<string, IEnumerable<string>> Headers { get; private set; }
    }

    /// <summary>A file to upload: its content and, optionally, its name and content type.</summary>
    public class FileParameter
    {
        /// <summary>
        /// The shorter constructors pass null for what they omit; CreateFileContent later replaces
        /// a null name with "file" and a null type with application/octet-stream.
        /// </summary>
        public FileParameter(Stream data) : this(data, null, null)
        {
        }

        public FileParameter(Stream data, string fileName) : this(data, fileName, null)
        {
        }

        public FileParameter(Stream data, string fileName, string contentType)
        {
            Data = data;
            FileName = fileName;
            ContentType = contentType;
        }

        public Stream Data { get; private set; }

        public string FileName { get; private set; }

        public string ContentType { get; private set; }
    }

    /// <summary>A downloaded file: the open content stream and the reply's headers; disposing it ends the reply.</summary>
    public class FileResponse : IDisposable
    {
        /// <summary>
        /// The HTTP reply behind the stream, kept only to be disposed with it.
        /// </summary>
        private readonly IDisposable response;

        public FileResponse(int statusCode, IReadOnlyDictionary<string, IEnumerable<string>> headers, Stream stream, IDisposable response)
        {
            StatusCode = statusCode;
            Headers = headers;
            Stream = stream;
            this.response = response;
        }

        public int StatusCode { get; private set; }

        public IReadOnlyDictionary<string, IEnumerable<string>> Headers { get; private set; }

        public Stream Stream { get; private set; }

        /// <summary>
        /// The stream is disposed before the reply it belongs to; both null checks let a
        /// FileResponse built without either still be disposed without error.
        /// </summary>
        public void Dispose()
        {
            Stream?.Dispose();
            response?.Dispose();
        }
    }
}
