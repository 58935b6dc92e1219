// Stand-in for the Subsembly EBICS client library (no registry serves it): an EBICS return code as
// the bank reports it (six digits; the first two give the class: 00 ok, 01 note, 03 warning,
// 06 and 09 error).
using System.Collections.Generic;

namespace Subsembly.EBICS
{
    public class EbicsReturnCode
    {
        internal const string Ok = "000000";
        internal const string DownloadPostprocessDone = "011000";
        internal const string AuthenticationFailed = "061001";
        internal const string InvalidRequest = "061002";
        internal const string NoDownloadDataAvailable = "090005";
        internal const string InvalidUserOrUserState = "091002";
        internal const string UnsupportedOrderType = "091006";
        internal const string SignatureVerificationFailed = "091301";

        private static readonly Dictionary<string, string> s_aSymbolicNames = new Dictionary<string, string>
        {
            { Ok, "EBICS_OK" },
            { DownloadPostprocessDone, "EBICS_DOWNLOAD_POSTPROCESS_DONE" },
            { AuthenticationFailed, "EBICS_AUTHENTICATION_FAILED" },
            { InvalidRequest, "EBICS_INVALID_REQUEST" },
            { NoDownloadDataAvailable, "EBICS_NO_DOWNLOAD_DATA_AVAILABLE" },
            { InvalidUserOrUserState, "EBICS_INVALID_USER_OR_USER_STATE" },
            { UnsupportedOrderType, "EBICS_UNSUPPORTED_ORDER_TYPE" },
            { SignatureVerificationFailed, "EBICS_SIGNATURE_VERIFICATION_FAILED" }
        };

        public EbicsReturnCode(string sCode)
        {
            Code = sCode;
            SymbolicName = s_aSymbolicNames.TryGetValue(sCode, out var sName) ? sName : "EBICS_" + sCode;
        }

        public string Code { get; }

        public string SymbolicName { get; }

        /// <summary>True for the error classes 06 and 09 (and anything above 03).</summary>
        public bool Error => !int.TryParse(Code.Substring(0, 2), out int nClass) || nClass > 3;

        public override string ToString()
        {
            return Code + " " + SymbolicName;
        }

        internal static EbicsReturnCode Parse(string sCode)
        {
            return string.IsNullOrEmpty(sCode) ? null : new EbicsReturnCode(sCode);
        }
    }
}
