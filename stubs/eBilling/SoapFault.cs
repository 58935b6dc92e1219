// Part of the e-bill stand-in server: a SOAP 1.1 fault to answer with.
using System;

namespace EBillingStandIn
{
    public class SoapFault : Exception
    {
        /// <param name="code">Qualified fault code, e.g. "soap:Client" or "wsse:FailedAuthentication".</param>
        /// <param name="withDetail">A fault about the body carries a detail element; one about a header does not.</param>
        public SoapFault(string code, string message, bool withDetail)
            : base(message)
        {
            this.Code = code;
            this.WithDetail = withDetail;
        }

        public string Code { get; private set; }

        public bool WithDetail { get; private set; }
    }
}
