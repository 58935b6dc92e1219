// Stand-in for MailBee.NET (not served by any registry): library-wide settings and the base
// exception, only as far as the parts use them.
using System;
using System.Text;

namespace MailBee
{
    /// <summary>Library-wide settings.</summary>
    public static class Global
    {
        /// <summary>The library's licence key as the application hands it over; the stand-in
        /// only keeps it.</summary>
        public static string LicenseKey { get; set; }

        /// <summary>The encoding for 8-bit data of unknown charset.</summary>
        public static Encoding DefaultEncoding { get; set; } = Encoding.Default;
    }

    /// <summary>Error raised by the library; <see cref="ErrorCode"/> tells its kind.</summary>
    public class MailBeeException : Exception
    {
        public MailBeeException(string message, int errorCode = 0, Exception innerException = null)
            : base(message, innerException)
        {
            this.ErrorCode = errorCode;
        }

        public int ErrorCode { get; }
    }
}
