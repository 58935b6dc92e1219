/*
 * Rewrites an email address whose domain part has non-ASCII characters into its IDNA ASCII form
 * and passes a caption and the fixed address to the callback. If the address is empty, has no '@',
 * has an empty domain, has a quote or angle bracket in the domain, or is already ASCII, the
 * callback is never called.
 */
using System.Globalization;

using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Mime.Mail
{
    public static class InternationalAddressHelper
    {
        private static readonly IdnMapping Idn = new IdnMapping();
        private static readonly System.Diagnostics.TraceSource Trace = new System.Diagnostics.TraceSource("Connectivity.Mail");

        public static void FixInternationalEmailAddress(string name, string email, System.Action<string, string> action)
        {
            if (string.IsNullOrEmpty(email))
            {
                return;
            }

            // LastIndexOf splits at the final '@', so a local part that itself contains '@' is
            // kept whole and only the text after the last '@' is treated as the domain.
            var indexOfAt = email.LastIndexOf("@", System.StringComparison.Ordinal);
            if (indexOfAt < 0)
            {
                return;
            }

            var domain = email.Substring(indexOfAt + 1);
            if (string.IsNullOrEmpty(domain) || domain.IndexOfAny(new[] { '<', '>', '"', '\'' }) != -1)
            {
                return;
            }

            var asciiDomain = Idn.GetAscii(domain);
            if (string.CompareOrdinal(asciiDomain, domain) == 0)
            {
                return;
            }

            Trace.Information("Domain part of email address {0} includes non-ascii charactes and will be replaced with {1}", email, asciiDomain);

            var fixedEmail = email.Substring(0, indexOfAt + 1) + asciiDomain;
            // Without a display name, the original unconverted address becomes the caption, so the
            // readable form is still shown next to the ASCII one.
            var caption = string.IsNullOrEmpty(name) ? email : name;
            action(caption, fixedEmail);
        }
    }
}
