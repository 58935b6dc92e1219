// Stand-in for the Nominatim geocoding service (no such service can be had here): an
// HttpListener on 127.0.0.1 that answers "search?format=json&limit=..&street=..&city=..&country=.."
// with the JSON array of the places it keeps whose given fields match (case-insensitive,
// contained), at most limit of them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;

namespace NominatimStandIn
{
    public class NominatimServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private Thread thread;

        /// <summary>The places the stand-in knows.</summary>
        public List<Place> Places { get; } = new List<Place>
        {
            new Place { Street = "12 Bahnhofstrasse", City = "Zürich", Country = "Schweiz", Latitude = 47.3717, Longitude = 8.5390 },
            new Place { Street = "3 Marktgasse", City = "Bern", Country = "Schweiz", Latitude = 46.9480, Longitude = 7.4474 },
            new Place { Street = "7 Rue du Lac", City = "Genève", Country = "Suisse", Latitude = 46.2044, Longitude = 6.1432 },
        };

        /// <summary>prefix is the listener prefix, e.g. "http://127.0.0.1:8791/".</summary>
        public NominatimServer(string prefix)
        {
            listener.Prefixes.Add(prefix);
        }

        public void Start()
        {
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true, Name = "Nominatim stand-in" };
            thread.Start();
        }

        public void Dispose()
        {
            if (listener.IsListening) { listener.Stop(); }
            listener.Close();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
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
            if (!context.Request.Url.AbsolutePath.TrimEnd('/').EndsWith("/search", StringComparison.OrdinalIgnoreCase))
            {
                Reply(context.Response, HttpStatusCode.NotFound, "text/plain", "unknown path");
                return;
            }

            var query = HttpUtility.ParseQueryString(context.Request.Url.Query);
            // Nominatim itself also serves other formats such as xml, jsonv2 and geojson; this
            // stub answers every format but json with 400.
            if (!string.Equals(query["format"], "json", StringComparison.OrdinalIgnoreCase))
            {
                Reply(context.Response, HttpStatusCode.BadRequest, "text/plain", "only format=json is served");
                return;
            }

            int limit;
            // 10 matches Nominatim's default limit; the service caps larger limits at 40, and this
            // stub does not.
            if (!int.TryParse(query["limit"], out limit) || limit < 1) { limit = 10; }

            // Substring matching over the stored places stands in for real geocoding, and each hit
            // carries only lat, lon and display_name, while Nominatim returns more fields such as
            // place_id and boundingbox.
            var found = Places.Where(p => Matches(p.Street, query["street"]) && Matches(p.City, query["city"]) && Matches(p.Country, query["country"]))
                .Take(limit)
                .Select(p => string.Format(CultureInfo.InvariantCulture,
                    "{{\"lat\":\"{0}\",\"lon\":\"{1}\",\"display_name\":\"{2}\"}}",
                    p.Latitude, p.Longitude, HttpUtility.JavaScriptStringEncode(p.Street + ", " + p.City + ", " + p.Country)));
            Reply(context.Response, HttpStatusCode.OK, "application/json", "[" + string.Join(",", found) + "]");
        }

        private static bool Matches(string value, string wanted)
        {
            return string.IsNullOrEmpty(wanted) || value.IndexOf(wanted.Trim(), StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static void Reply(HttpListenerResponse response, HttpStatusCode status, string contentType, string body)
        {
            var bytes = Encoding.UTF8.GetBytes(body);
            response.StatusCode = (int)status;
            response.ContentType = contentType + "; charset=utf-8";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.OutputStream.Close();
        }
    }
}
