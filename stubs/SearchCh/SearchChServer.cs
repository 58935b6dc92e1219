// Stand-in for the search.ch phone directory API (no such service can be had here): an
// HttpListener on 127.0.0.1 that answers "?was=...&wo=...&maxnum=...&key=..." queries from the
// entries it keeps, as an Atom feed whose entries carry the directory fields.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml.Linq;

namespace SearchChStandIn
{
  public class SearchChServer : IDisposable
  {
    private static readonly XNamespace Atom = "http://www.w3.org/2005/Atom";
    private static readonly XNamespace Tel = "http://tel.search.ch/api/spec/result/1.0/";

    private readonly HttpListener m_Listener = new HttpListener();
    private readonly string m_ApiKey;
    private Thread m_Thread;

    /// <summary>The entries the directory holds.</summary>
    public List<DirectoryEntry> Entries { get; } = new List<DirectoryEntry>
    {
      new DirectoryEntry { Name = "Muster", FirstName = "Hans", Street = "Bahnhofstrasse", StreetNo = "12", Zip = "8001", City = "Zürich",
        Phone = "+41441234567", Fax = "+41441234568", Mobile = "+41791234567", Email = "hans.muster@example.ch", Website = "http://www.example.ch" },
      new DirectoryEntry { Name = "Muster", FirstName = "Anna", Street = "Marktgasse", StreetNo = "3", Zip = "3011", City = "Bern",
        Phone = "+41313334455" },
      new DirectoryEntry { Name = "Beispiel AG", Street = "Seestrasse", StreetNo = "100", Zip = "8002", City = "Zürich",
        Phone = "+41442001000", Fax = "+41442001001", Email = "info@beispiel.example", Website = "http://beispiel.example" },
      new DirectoryEntry { Name = "Exemple", FirstName = "Pierre", Street = "Rue du Lac", StreetNo = "7", Zip = "1201", City = "Genève",
        Phone = "+41227001122", Mobile = "+41786665544" },
    };

    /// <summary>The query string of the last request, as it arrived.</summary>
    public string LastQuery { get; private set; }

    /// <summary>
    /// prefix is the listener prefix, e.g. "http://127.0.0.1:8790/api/"; with an apiKey only that
    /// key is accepted, without one any non-empty key is.
    /// </summary>
    public SearchChServer(string prefix, string apiKey)
    {
      m_Listener.Prefixes.Add(prefix);
      m_ApiKey = apiKey;
    }

    public void Start()
    {
      m_Listener.Start();
      m_Thread = new Thread(Serve) { IsBackground = true, Name = "search.ch stand-in" };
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
          try { Reply(context.Response, HttpStatusCode.InternalServerError, "text/plain", ex.Message); } catch { }
        }
      }
    }

    private void Answer(HttpListenerContext context)
    {
      string query = context.Request.Url.Query;
      LastQuery = query.StartsWith("?") ? query.Substring(1) : query;
      var args = HttpUtility.ParseQueryString(LastQuery, Encoding.UTF8);

      string key = args["key"];
      // With no key configured, any non-empty key passes here, whereas search.ch answers only keys
      // it has issued.
      if (string.IsNullOrEmpty(key) || (m_ApiKey != null && key != m_ApiKey))
      {
        Reply(context.Response, HttpStatusCode.Forbidden, "text/plain", "Invalid API key");
        return;
      }
      // A request carrying only "q" passes this check, but Search reads only "was" and "wo", so
      // "q" is ignored and every entry matches. search.ch uses "q" as a search string of its own.
      if (string.IsNullOrEmpty(args["was"]) && string.IsNullOrEmpty(args["wo"]) && string.IsNullOrEmpty(args["q"]))
      {
        Reply(context.Response, HttpStatusCode.BadRequest, "text/plain", "No search terms");
        return;
      }

      int maxnum;
      if (!int.TryParse(args["maxnum"], out maxnum) || maxnum <= 0) { maxnum = 10; }

      var found = Search(args["was"], args["wo"]).ToList();
      Reply(context.Response, HttpStatusCode.OK, "application/atom+xml; charset=utf-8", MakeFeed(found.Take(maxnum), found.Count).ToString());
    }

    /// <summary>
    /// Each word of "was" must occur in the name, first name or phone number, each word of "wo" in
    /// the street, house number, postal code or city (case ignored).
    /// </summary>
    public IEnumerable<DirectoryEntry> Search(string was, string wo)
    {
      var whatTerms = Terms(was);
      var whereTerms = Terms(wo);
      return Entries.Where(e =>
        whatTerms.All(t => Contains(e.Name, t) || Contains(e.FirstName, t) || PhoneMatches(e.Phone, t) || PhoneMatches(e.Mobile, t)) &&
        whereTerms.All(t => Contains(e.Street, t) || Contains(e.StreetNo, t) || Contains(e.Zip, t) || Contains(e.City, t)));
    }

    private static string[] Terms(string text)
    {
      return (text ?? string.Empty).Split(new[] { ' ', ',', '+' }, StringSplitOptions.RemoveEmptyEntries);
    }

    private static bool Contains(string field, string term)
    {
      return field != null && field.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    /// <summary>Numbers are compared by their digits, "0..." standing for "+41...".</summary>
    private static bool PhoneMatches(string phone, string term)
    {
      if (phone == null) { return false; }
      string digits = Digits(term);
      if (digits.Length == 0) { return false; }
      string national = Digits(phone);
      if (national.StartsWith("41")) { national = "0" + national.Substring(2); }
      if (digits.StartsWith("41")) { digits = "0" + digits.Substring(2); }
      return national.Contains(digits);
    }

    private static string Digits(string text)
    {
      return new string(text.Where(char.IsDigit).ToArray());
    }

    private static XDocument MakeFeed(IEnumerable<DirectoryEntry> entries, int total)
    {
      var feed = new XElement(Atom + "feed",
        new XAttribute(XNamespace.Xmlns + "tel", Tel.NamespaceName),
        new XElement(Atom + "title", new XAttribute("type", "text"), "tel.search.ch API Search Results"),
        new XElement(Atom + "updated", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)),
        new XElement(Atom + "totalResults", total));

      foreach (var e in entries)
      {
        var entry = new XElement(Atom + "entry",
          new XElement(Atom + "id", "urn:uuid:" + Guid.NewGuid()),
          new XElement(Atom + "title", new XAttribute("type", "text"), string.IsNullOrEmpty(e.FirstName) ? e.Name : e.Name + ", " + e.FirstName));
        Add(entry, Tel + "name", e.Name);
        Add(entry, Tel + "firstname", e.FirstName);
        Add(entry, Tel + "street", e.Street);
        Add(entry, Tel + "streetno", e.StreetNo);
        Add(entry, Tel + "zip", e.Zip);
        Add(entry, Tel + "city", e.City);
        Add(entry, Tel + "phone", e.Phone);
        AddExtra(entry, "fax", e.Fax);
        AddExtra(entry, "mobile", e.Mobile);
        AddExtra(entry, "email", e.Email);
        AddExtra(entry, "website", e.Website);
        feed.Add(entry);
      }
      return new XDocument(new XDeclaration("1.0", "utf-8", null), feed);
    }

    private static void Add(XElement entry, XName name, string value)
    {
      if (!string.IsNullOrEmpty(value)) { entry.Add(new XElement(name, value)); }
    }

    private static void AddExtra(XElement entry, string type, string value)
    {
      if (!string.IsNullOrEmpty(value)) { entry.Add(new XElement(Tel + "extra", new XAttribute("type", type), value)); }
    }

    private static void Reply(HttpListenerResponse response, HttpStatusCode status, string contentType, string body)
    {
      byte[] bytes = new UTF8Encoding(false).GetBytes(body);
      response.StatusCode = (int)status;
      response.ContentType = contentType;
      response.ContentLength64 = bytes.Length;
      response.OutputStream.Write(bytes, 0, bytes.Length);
      response.Close();
    }
  }
}
