// Stand-in for the customer portal's REST API (no such server can be had here): an HttpListener
// on 127.0.0.1 that keeps documents, their tags and file contents in memory and answers
// /api/v1/PrimeDocument/... calls (JSON bodies, ids in the path, multipart uploads, list queries
// with filters) the way the client expects; failures come back as problem-details JSON.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Web;
using Newtonsoft.Json.Linq;

namespace CPortalStandIn
{
  public class CPortalServer : IDisposable
  {
    private readonly HttpListener m_Listener = new HttpListener();
    private readonly string m_Token;
    private readonly object m_Lock = new object();
    private readonly Dictionary<int, JObject> m_Documents = new Dictionary<int, JObject>();
    private readonly Dictionary<int, int[]> m_Tags = new Dictionary<int, int[]>();
    private readonly Dictionary<int, byte[]> m_Contents = new Dictionary<int, byte[]>();
    private int m_NextId = 1000;
    private Thread m_Thread;

    /// <summary>The names of the tags the portal knows, by id.</summary>
    public Dictionary<int, string> TagNames { get; } = new Dictionary<int, string> { { 1, "Contract" }, { 2, "Offer" }, { 3, "Invoice" } };

    /// <summary>The Authorization header of the last request, as it arrived.</summary>
    public string LastAuthorization { get; private set; }

    /// <summary>
    /// prefix is the listener prefix, e.g. "http://127.0.0.1:8792/"; with a token only requests
    /// bearing "Bearer token" are served, the others get 401.
    /// </summary>
    public CPortalServer(string prefix, string token)
    {
      m_Listener.Prefixes.Add(prefix);
      m_Token = token;
    }

    public void Start()
    {
      m_Listener.Start();
      m_Thread = new Thread(Serve) { IsBackground = true, Name = "customer portal stand-in" };
      m_Thread.Start();
    }

    public void Stop()
    {
      if (m_Listener.IsListening) { m_Listener.Stop(); }
      m_Listener.Close();
    }

    public void Dispose()
    {
      Stop();
    }

    private void Serve()
    {
      while (m_Listener.IsListening)
      {
        HttpListenerContext context;
        try { context = m_Listener.GetContext(); }
        catch (Exception) { return; } // listener stopped

        try { Answer(context); }
        catch (Exception ex)
        {
          try { Problem(context.Response, HttpStatusCode.InternalServerError, "Server error", ex.Message); } catch { }
        }
      }
    }

    private void Answer(HttpListenerContext context)
    {
      var request = context.Request;
      LastAuthorization = request.Headers["Authorization"];
      if (m_Token != null && LastAuthorization != "Bearer " + m_Token)
      {
        Problem(context.Response, HttpStatusCode.Unauthorized, "Unauthorized", "A valid access token is required.");
        return;
      }

      var segments = request.Url.AbsolutePath.Trim('/').Split('/');
      if (segments.Length < 4 || segments[0] != "api" || segments[1] != "v1" || segments[2] != "PrimeDocument")
      {
        Problem(context.Response, HttpStatusCode.NotFound, "Not found", request.Url.AbsolutePath);
        return;
      }

      string action = segments[3];
      int id = 0;
      if (segments.Length > 4 && !int.TryParse(segments[4], out id))
      {
        Problem(context.Response, HttpStatusCode.BadRequest, "Bad request", "The id is not a number.");
        return;
      }

      lock (m_Lock)
      {
        switch (request.HttpMethod + " " + action)
        {
          case "POST UpsertDocument": UpsertDocument(context); return;
          case "GET GetPrimeDocument": GetDocument(context, id); return;
          case "POST GetPrimeDocuments": GetDocuments(context); return;
          case "GET GetTags": GetTags(context, id); return;
          case "POST UpsertDocumentTag": UpsertDocumentTag(context); return;
          case "POST UploadContent": UploadContent(context, id); return;
          case "GET DownloadPrimeDocument": Download(context); return;
        }
      }
      Problem(context.Response, HttpStatusCode.NotFound, "Not found", request.HttpMethod + " " + action);
    }

    private void UpsertDocument(HttpListenerContext context)
    {
      var command = ReadJson(context.Request);
      var idToken = command["id"];
      int id;
      if (idToken == null || idToken.Type == JTokenType.Null)
      {
        if (string.IsNullOrEmpty((string)command["name"]))
        {
          ValidationProblem(context.Response, "name", "The document needs a name.");
          return;
        }
        id = ++m_NextId;
        m_Documents[id] = new JObject { ["id"] = id, ["boid"] = 24, ["guid"] = Guid.NewGuid(), ["creationDate"] = DateTime.UtcNow };
      }
      else
      {
        id = (int)idToken;
        if (!m_Documents.ContainsKey(id)) { NotFound(context.Response, id); return; }
      }

      var document = m_Documents[id];
      foreach (var property in command.Properties().Where(p => p.Name != "id"))
      {
        document[property.Name] = property.Value;
      }
      document["modificationDate"] = DateTime.UtcNow;
      Json(context.Response, new JObject { ["id"] = id, ["boid"] = document["boid"], ["guid"] = document["guid"] });
    }

    private void GetDocument(HttpListenerContext context, int id)
    {
      JObject document;
      if (!m_Documents.TryGetValue(id, out document)) { NotFound(context.Response, id); return; }
      Json(context.Response, WithSize(document));
    }

    // A copy of the document with the size of its content.
    private JObject WithSize(JObject document)
    {
      var reply = (JObject)document.DeepClone();
      byte[] content;
      reply["sizeInBytes"] = m_Contents.TryGetValue((int)document["id"], out content) ? content.Length : 0;
      return reply;
    }

    // The document fields that a "MultiLong" filter of a list query can name.
    private static readonly Dictionary<string, string> MultiLongFields = new Dictionary<string, string>
    {
      { "Owner", "ownerUserId" }, { "CreatedByUser", "createdByUserId" }, { "CheckOutUser", "checkOutUserId" },
      { "Flag", "flagDimensionId" }, { "Priority", "priorityDimensionId" }, { "Language", "languageDimensionId" },
    };

    /// <summary>
    /// A list query: status 1 asks for the recycle bin (documents with a deletion date), 0 for the
    /// rest; the search value is looked for in name and subject; every "MultiLong" filter on a
    /// field above must hold; "limit" caps the count. Any other filter is refused.
    /// </summary>
    private void GetDocuments(HttpListenerContext context)
    {
      var query = ReadJson(context.Request);
      IEnumerable<JObject> result = m_Documents.Values;
      bool deleted = (int?)query["status"] == 1;
      result = result.Where(d => (d["dateOfDeletion"] != null && d["dateOfDeletion"].Type != JTokenType.Null) == deleted);
      string search = (string)query["searchValue"];
      if (!string.IsNullOrEmpty(search))
      {
        result = result.Where(d => new[] { (string)d["name"], (string)d["subject"] }.Any(t => t != null && t.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0));
      }
      foreach (JObject filter in (query["filters"] as JArray ?? new JArray()))
      {
        string field;
        if ((string)filter["type"] != "MultiLong" || !MultiLongFields.TryGetValue((string)filter["name"] ?? "", out field))
        {
          ValidationProblem(context.Response, "filters", "The stand-in does not filter by " + filter.ToString(Newtonsoft.Json.Formatting.None) + ".");
          return;
        }
        var values = filter["values"].Select(v => (long)v).ToList();
        result = result.Where(d => d[field] != null && d[field].Type != JTokenType.Null && values.Contains((long)d[field])).ToList();
      }
      int limit = (int?)query["limit"] ?? 0;
      if (limit > 0) { result = result.Take(limit); }
      Json(context.Response, new JArray(result.Select(WithSize)));
    }

    private void GetTags(HttpListenerContext context, int id)
    {
      if (!m_Documents.ContainsKey(id)) { NotFound(context.Response, id); return; }
      int[] tags;
      m_Tags.TryGetValue(id, out tags);
      Json(context.Response, new JArray((tags ?? new int[0]).Select(t => new JObject { ["id"] = t, ["name"] = TagNames[t] })));
    }

    private void UpsertDocumentTag(HttpListenerContext context)
    {
      var command = ReadJson(context.Request);
      int id = (int)command["documentId"];
      if (!m_Documents.ContainsKey(id)) { NotFound(context.Response, id); return; }
      var tagIds = (command["tagIds"] ?? new JArray()).Select(t => (int)t).ToArray();
      var unknown = tagIds.Where(t => !TagNames.ContainsKey(t)).ToList();
      if (unknown.Count > 0)
      {
        ValidationProblem(context.Response, "tagIds", "Unknown tag " + string.Join(", ", unknown) + ".");
        return;
      }
      m_Tags[id] = tagIds;
      Empty(context.Response);
    }

    private void UploadContent(HttpListenerContext context, int id)
    {
      if (!m_Documents.ContainsKey(id)) { NotFound(context.Response, id); return; }
      var content = new StreamContent(context.Request.InputStream);
      content.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType);
      MultipartMemoryStreamProvider parts;
      try { parts = content.ReadAsMultipartAsync().Result; }
      catch (Exception) { Problem(context.Response, HttpStatusCode.BadRequest, "Bad request", "Multipart content expected."); return; }
      var file = parts.Contents.FirstOrDefault(p => p.Headers.ContentDisposition != null && p.Headers.ContentDisposition.Name != null && p.Headers.ContentDisposition.Name.Trim('"') == "file");
      if (file == null) { ValidationProblem(context.Response, "file", "No file was sent."); return; }
      m_Contents[id] = file.ReadAsByteArrayAsync().Result;
      var fileName = file.Headers.ContentDisposition.FileName;
      if (fileName != null) { m_Documents[id]["fileName"] = fileName.Trim('"'); }
      Empty(context.Response);
    }

    private void Download(HttpListenerContext context)
    {
      string guid = HttpUtility.ParseQueryString(context.Request.Url.Query)["guid"];
      var entry = m_Documents.FirstOrDefault(d => string.Equals((string)d.Value["guid"], guid, StringComparison.OrdinalIgnoreCase));
      byte[] content;
      if (entry.Value == null || !m_Contents.TryGetValue(entry.Key, out content))
      {
        Problem(context.Response, HttpStatusCode.NotFound, "Not found", "No content for document " + guid + ".");
        return;
      }
      context.Response.StatusCode = 200;
      context.Response.ContentType = "application/octet-stream";
      context.Response.ContentLength64 = content.Length;
      context.Response.OutputStream.Write(content, 0, content.Length);
      context.Response.Close();
    }

    private static JObject ReadJson(HttpListenerRequest request)
    {
      using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
      {
        return JObject.Parse(reader.ReadToEnd());
      }
    }

    private static void NotFound(HttpListenerResponse response, int id)
    {
      Problem(response, HttpStatusCode.NotFound, "Not found", "There is no document " + id + ".");
    }

    private static void ValidationProblem(HttpListenerResponse response, string field, string message)
    {
      Reply(response, HttpStatusCode.BadRequest, "application/problem+json", new JObject
      {
        ["type"] = "https://tools.ietf.org/html/rfc7231#section-6.5.1",
        ["title"] = "One or more validation errors occurred.",
        ["status"] = 400,
        ["errors"] = new JObject { [field] = new JArray(message) }
      }.ToString());
    }

    private static void Problem(HttpListenerResponse response, HttpStatusCode status, string title, string detail)
    {
      Reply(response, status, "application/problem+json", new JObject { ["title"] = title, ["status"] = (int)status, ["detail"] = detail }.ToString());
    }

    private static void Json(HttpListenerResponse response, JToken body)
    {
      Reply(response, HttpStatusCode.OK, "application/json; charset=utf-8", body.ToString());
    }

    private static void Empty(HttpListenerResponse response)
    {
      response.StatusCode = 204;
      response.Close();
    }

    private static void Reply(HttpListenerResponse response, HttpStatusCode status, string contentType, string body)
    {
      var bytes = Encoding.UTF8.GetBytes(body);
      response.StatusCode = (int)status;
      response.ContentType = contentType;
      response.ContentLength64 = bytes.Length;
      response.OutputStream.Write(bytes, 0, bytes.Length);
      response.Close();
    }
  }
}
