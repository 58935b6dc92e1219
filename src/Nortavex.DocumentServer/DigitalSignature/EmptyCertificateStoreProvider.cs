/*
 * Stands in for a certificate store when signature data is added to a PDF's Document Security
 * Store. Any certificate request is logged as an error and then fails, because the certificate is
 * expected to come from the signature itself.
 */
using System;
using System.Diagnostics;
using System.Linq;
using DevExpress.Office.DigitalSignatures;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.DocumentServer.DigitalSignature
{
    class EmptyCertificateStoreProvider : ICertificateStoreProvider
    {
        private static readonly TraceSource ts = new TraceSource("Portal.Documents.DigitalSignature");

        public byte[] GetCertificate(byte[] subjectDN)
        {
            TraceSourceExtensions.Error1(ts, "Received certificate request to certificate store provider in order to fill PDF DSS for LTV." +
                " Certificate should be included in digital signature and loaded from it.");

            throw new InvalidOperationException("Failed to load signature certificate from the signature.");
        }
    }
}
