/*
 * Wraps the library's EbicsTransport and stores the local time in RequestTimestamp just before
 * forwarding each request, so the property holds when the latest call started.
 */
using System;
using System.Xml;
using System.Security.Cryptography;
using Subsembly.EBICS;

namespace Nortavex.Connectivity.Ebics
{
    public class PrimeEbicsTransport : IEbicsTransport
    {
        private readonly EbicsTransport realTransport = new EbicsTransport();

        public DateTime RequestTimestamp
        {
            get;
            private set;
        }
        
        public XmlDocument SendRequest(EbicsTrace aTrace, XmlDocument xmlRequest, string sUrl)
        {
            // Set before sending, so it changes even when the request then fails.
            RequestTimestamp = DateTime.Now;
            return realTransport.SendRequest(aTrace, xmlRequest, sUrl);
        }   
    }
}
