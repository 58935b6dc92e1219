/*
 * Turns an AddressData into a structured Nominatim search, fetches it over HTTP and returns the
 * first match as a GeoCoordinate, or null when nothing matches. BuildQueryString assembles street,
 * city and country parameters with JSON format and a one-result limit. GetRequest sends the query
 * with a User-Agent made from the sanitized name given to the constructor and the assembly
 * version. NominatimResponse reads latitude and longitude from the returned JSON array. The search
 * address is read from the environment once at type initialization, so changing the variable later
 * does not affect a running process.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Device.Location;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace Nortavex.Business.Location
{
    public class NominatimGeocodingProvider : IGeocodingProvider
    {
        /// <summary>
        /// The search address of the geocoding service; the NOMINATIM_SEARCH_URL setting points
        /// it elsewhere, e.g. at the local stand-in (http://127.0.0.1:8791/search).
        /// </summary>
        private static readonly string SearchUrl = Environment.GetEnvironmentVariable("NOMINATIM_SEARCH_URL") ?? "https://nominatim.openstreetmap.org/search";

        private readonly string userAgent;

        /// <summary>
        /// Strips every character outside A-Z, a-z and 0-9, e.g. "My App-2" becomes "MyApp2", so
        /// the value can serve as a product token in the User-Agent header; a null argument throws
        /// from Regex.Replace.
        /// </summary>
        public NominatimGeocodingProvider(string userAgent)
        {
            Regex rgx = new Regex("[^a-zA-Z0-9]");
            this.userAgent = rgx.Replace(userAgent, "");
        }

        public async Task<GeoCoordinate> GetCoordinatesAsync(AddressData address)
        {
            IEnumerable<NominatimResponse> results = await Geocode(address);
            return ConvertToCoordinate(results);
        }

        private async Task<IEnumerable<NominatimResponse>> Geocode(AddressData address)
        {
            Uri queryUri = BuildQueryString(address);
            return await GetRequest(queryUri).ConfigureAwait(false);
        }

        /// <summary>
        /// Only non-empty address parts become parameters; values are escaped with
        /// Uri.EscapeDataString, while the keys are fixed literals.
        /// </summary>
        private Uri BuildQueryString(AddressData address)
        {
            var parameters = new Dictionary<string, string>
            {
                {"format", "json"},
                {"limit", "1"}
            };

            if (!string.IsNullOrEmpty(address.Address.Street))
            {
                // The house number is put before the street ahead of reordering, e.g. "12" and
                // "Main Street" give "12 Main Street".
                if (!string.IsNullOrEmpty(address.Address.HouseNumber))
                {
                    parameters.Add("street", FormatStreet(address.Address.HouseNumber + " " + address.Address.Street));
                }
                else
                {
                    parameters.Add("street", FormatStreet(address.Address.Street));
                }
            }

            if (!string.IsNullOrEmpty(address.Address.City))
            {
                parameters.Add("city", address.Address.City);
            }

            if (!string.IsNullOrEmpty(address.Address.CountryName))
            {
                parameters.Add("country", address.Address.CountryName);
            }

            return new Uri(SearchUrl + "?" + string.Join("&", parameters.Select(x => x.Key + "=" + Uri.EscapeDataString(x.Value))));
        }

        static readonly char[] separators = new char[] { ' ', ','};

        /// <summary>
        /// Splits on spaces and commas and moves whole-integer tokens to the front, keeping their
        /// order within each group: "Hauptstrasse 5, Hof" gives "5 Hauptstrasse Hof". A token like
        /// "5a" is not an integer and stays among the words; commas are dropped.
        /// </summary>
        private string FormatStreet(string street)
        {
            var parts = street.Split(separators, StringSplitOptions.RemoveEmptyEntries);
            var sortedParts = parts.Where(x => Int32.TryParse(x, out var _)).Concat(parts.Where(x => !Int32.TryParse(x, out var _)));
            return String.Join(" ", sortedParts);
        }

        /// <summary>
        /// Only the first response is used, and the query asks for at most one.
        /// </summary>
        private GeoCoordinate ConvertToCoordinate(IEnumerable<NominatimResponse> responses)
        {
            NominatimResponse response = responses.FirstOrDefault();
            if (response == null)
            {
                return null;
            }

            return new GeoCoordinate(response.Latitude, response.Longitude);
        }

        private async Task<List<NominatimResponse>> GetRequest(Uri url)
        {
            // A new HttpClient is created and disposed for each request; GetStringAsync throws
            // HttpRequestException on a non-success status, which reaches the caller of
            // GetCoordinatesAsync.
            using (var httpClient = new HttpClient())
            {
                httpClient.DefaultRequestHeaders.UserAgent.Clear();
                httpClient.DefaultRequestHeaders.UserAgent.Add(new ProductInfoHeaderValue(userAgent, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                return NominatimResponse.FromJson(await httpClient.GetStringAsync(url).ConfigureAwait(false));
            }
        }
    }

    /// <summary>
    /// Only lat and lon are mapped; Json.NET ignores the other fields of each result by default.
    /// </summary>
    class NominatimResponse
    {
        [JsonProperty("lat")]
        public double Latitude { get; set; }

        [JsonProperty("lon")]
        public double Longitude { get; set; }

        public static List<NominatimResponse> FromJson(string json) => JsonConvert.DeserializeObject<List<NominatimResponse>>(json);
    }
}
