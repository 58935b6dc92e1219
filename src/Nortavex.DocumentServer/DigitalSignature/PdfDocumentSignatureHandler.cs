/*
 * Signs a PDF in two steps around an external signer. PreparePdfForSigning opens the input file,
 * adds a deferred signature carrying the caller's name, reason, location and contact details, and
 * returns the hash that the external party must sign. FinishSigning embeds that signature, reloads
 * the result and adds CRL and OCSP data for the newest signature field before saving. Both calls
 * share this instance's fields, so PreparePdfForSigning must run first on the same object.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using DevExpress.Office.DigitalSignatures;
using DevExpress.Pdf;

namespace Nortavex.DocumentServer.DigitalSignature
{
    public class PdfDocumentSignatureHandler : IDisposable
    {
        private PdfDocumentSigner signer;
        private PdfDeferredSigner deferredSigner;
        private ExternalSignerData signerData;

        /// <summary>
        /// Prepares document for signing and returns hash of the document to sign.
        /// </summary>
        /// <param name="inputFilePath">Source PDF document.</param>
        /// <param name="signerData">Signer reference information.</param>
        /// <param name="signatureData">Signer personal information.</param>
        /// <returns>Document hash value.</returns>
        public byte[] PreparePdfForSigning(string inputFilePath, ExternalSignerData signerData, SignatureData signatureData)
        {
            this.signerData = signerData;
            
            signer = new PdfDocumentSigner(inputFilePath);
            
            ExternalSignerInfo signerInfo = GetExternalSignerInfo(signerData);
            var signatureInfo = new PdfSignatureFieldInfo(1)
            {
                SignatureBounds = new PdfRectangle(10, 10, 100, 100),
            };

            var builder = new PdfDeferredSignatureBuilder(signerInfo, signatureInfo)
            {
                Location = signatureData.Location,
                Reason = signatureData.Reason,
                ContactInfo = signatureData.ContactInfo,
                Name = signatureData.Name,
            };

            deferredSigner = signer.SignDeferred(builder);

            return deferredSigner.HashValue;
        }

        /// <summary>
        /// Finishes signing process and applies DSS information as OCSP response and CRL to the PDF document.
        /// </summary>
        /// <param name="outputFilePath">Output signed PDF document.</param>
        /// <param name="signature">Digital signature value.</param>
        public void FinishSigning(string outputFilePath, byte[] signature)
        {
            using (var ms = new MemoryStream())
            {
                // The signed document goes to memory, not to the output path, so revocation data
                // can be added before the final save.
                deferredSigner.Sign(ms, signature);
                // Rewinds so the second signer reads the bytes just written from the start.
                ms.Position = 0;

                using (var postSigner = new PdfDocumentSigner(ms))
                {

                    // The last name returned is taken as the signature just applied; Last throws
                    // InvalidOperationException on an empty list.
                    var signatureFieldName = postSigner.GetSignatureFieldNames(false)
                        .Last();

                    var crlClient = new CrlClient(signerData.CrlUris);
                    var ocspClient = new OcspClient(signerData.OscpUri);

                    postSigner.AddToDss(signatureFieldName, crlClient, ocspClient, new EmptyCertificateStoreProvider());
                    postSigner.SaveDocument(outputFilePath);
                }
            }
        }

        public void Dispose()
        {
            if (signer != null)
                signer.Dispose();
        }

        private ExternalSignerInfo GetExternalSignerInfo(ExternalSignerData signerData)
        {
            // The cast goes by numeric value, so ExternalSignatureType members must keep the
            // numbers of the matching PdfSignatureType members; the hash algorithm is always
            // SHA-256.
            return new ExternalSignerInfo((PdfSignatureType)signerData.ExternalSignatureType, signerData.SignatureSize, HashAlgorithmType.SHA256);
        }

    }
}
