using System;
using System.Collections.Generic;
using DevExpress.Pdf;

namespace Nortavex.DocumentServer.DigitalSignature
{
    /// <summary>
    /// The values are cast straight to PdfSignatureType, so their numbers must stay in line with
    /// that enum.
    /// </summary>
    public enum ExternalSignatureType
    {
        Pkcs7 = 0,
        PAdES = 1,
        Timestamp = 2
    }

    public class ExternalSignerData
    {
        /// <summary>
        /// The lists and URIs are stored as given and are not checked for null.
        /// </summary>
        public ExternalSignerData(ExternalSignatureType externalSignatureType, Int32 signatureSize, List<Uri> crlUris, Uri oscpUri)
        {
            ExternalSignatureType = externalSignatureType;
            // Space reserved in the PDF for the signature; a signature that is larger will not
            // fit.
            SignatureSize = signatureSize;
            CrlUris = crlUris;
            OscpUri = oscpUri;
        }

        /// <summary>
        /// The signature’s format.
        /// </summary>
        public ExternalSignatureType ExternalSignatureType { get; private set; }
        
        /// <summary>
        /// The size of a signature.
        /// <note type="note">
        /// If the format of sig object is adbe.pkcs7.detached, then the signature size depends on, for example, the certificate and how many Online Certificate Status Protocol response values are included in the signature, and so on
        /// </note>
        /// </summary>
        public Int32 SignatureSize { get; private set; }

        /// <summary>
        /// Collection of CRL URIs included in Document Security Store.
        /// </summary>
        public List<Uri> CrlUris { get; private set; }

        /// <summary>
        /// OCSP URI included in Document Security Store.
        /// </summary>
        public Uri OscpUri { get; private set; }

    }

}
