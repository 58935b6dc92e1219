/*
 * Builds a Google Maps search link for a business item from the values of the named properties.
 * Missing properties and empty values are skipped. Properties whose names end in "_ID" are shown
 * as the cached text of the referenced item, and the values are joined with commas in the given
 * order and URL-encoded.
 */
using System;
using System.Linq;
using System.Text;
using System.Web;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Common
{
    public class GoogleMapsHttpQueryService
    {
        private readonly Portal portal;

        public GoogleMapsHttpQueryService(Portal portal)
        {
            this.portal = portal;
        }

        public string GetGoogleMapsHttpQueryString(BusinessItem bi, params string[] properties)
        {
            var addressPageUrl = "http://maps.google.com/maps?q=";
            var queryString = GetQueryString(bi, properties);
            // The whole comma-joined text is encoded as one query value, so its commas and spaces
            // are escaped.
            var url = addressPageUrl + HttpUtility.UrlEncode(queryString);
            return url;
        }

        /// <summary>
        /// Optimized to avoid Linq
        /// </summary>
        private string GetQueryString(BusinessItem bi, string[] properties)
        {
            StringBuilder sb = new StringBuilder();
            foreach (string prop in properties)
            {
                BusinessProperty value = bi.FindProperty(prop);
                if (value is null)
                {
                    continue;
                }

                string strValue = string.Empty;
                // The value is converted to a long item ID and replaced by that item's medium text
                // from the portal cache.
                if (prop.EndsWith("_ID"))
                {
                    strValue = portal.Cache.GetItemTextMedium(Convert.ToInt64(value.Value));
                }
                else
                {
                    strValue = value.Value.ToString();
                }
                if (!string.IsNullOrEmpty(strValue))
                {
                    // A comma goes in only between non-empty values, so skipped properties leave
                    // no empty segments, as in "Main 1,Berlin".
                    if (sb.Length > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(strValue);
                }
            }

            return sb.ToString();
        }
    }
}
