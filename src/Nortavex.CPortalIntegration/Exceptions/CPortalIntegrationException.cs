/*
 * Turns a failed API call into a CPortalIntegrationException by reading the response body. Create
 * tries a validation problem-details shape first, then a plain title/type shape. It falls back to
 * the API exception's own message when there is no body or neither parse yields an object. Parse
 * errors, and any errors while reading the parsed result, are swallowed so each attempt simply
 * falls through to the next.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using static System.String;

namespace Nortavex.CPortalIntegration.Exceptions
{
    public class CPortalIntegrationException : LocalizableException
    {
		public CPortalIntegrationException(string key) : base(key, key)
		{
		}

        /// <summary>
        /// Set only by Create from the body's type field, so it stays null when there is no
        /// response body.
        /// </summary>
        public string CPortalExceptionType { get; private set; }
        private class ErrorResponse
        {
            public string title { get; set; }
            public string type { get; set; }
        }

        public static CPortalIntegrationException Create(ApiException apiException)
        {
            if (apiException.Response == null)
            {
                return new CPortalIntegrationException(apiException.Message);
            }

            // Try to parse validation Problem Details first
            try
            {
                var problemDetails = JsonConvert.DeserializeObject<ValidationProblemDetails>(apiException.Response);
                if (problemDetails != null)
                {
                    string detail = problemDetails.Detail;
                    // With no detail, every validation message across all fields is joined one per
                    // line; for example, errors {a:[x], b:[y,z]} gives x, y and z on three lines.
                    if (String.IsNullOrEmpty(problemDetails.Detail)) {
                        List<string> details = problemDetails.Errors.Values.SelectMany(x => x).ToList();
						detail = string.Join(Environment.NewLine, details);
                    }
                    // The title is used only when both the detail and the joined errors are empty.
                    return new CPortalIntegrationException(String.IsNullOrEmpty(detail) ? problemDetails.Title : detail)
                    { CPortalExceptionType = problemDetails.Type };
                }
            }
            catch { }

            // Try to parse as a general ErrorResponse
            try
            {
                var errorResponse = JsonConvert.DeserializeObject<ErrorResponse>(apiException.Response);
                if (errorResponse != null)
                {
                    return new CPortalIntegrationException(errorResponse.title)
                    { CPortalExceptionType = errorResponse.type };
                }
            }
            catch { }

            // If all else fails, return a generic CPortalIntegrationException
            return new CPortalIntegrationException(apiException.Message);
        }
    }
}
