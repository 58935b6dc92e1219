using DevExpress.Office.DigitalSignatures;
using DevExpress.Pdf;
using DevExpress.Pdf.Native;
using Nortavex.DocumentServer.DigitalSignature;

    
namespace Nortavex.DigitalSignature.ExternalSigner
{
    public class TestCertificateSigner : IExternalSigner
    {
        /// <summary>
        /// The OID must match the hash algorithm used to produce the digest passed to GetSignature
        /// (PdfDocumentSignatureHandler hashes with SHA-256).
        /// </summary>
        private readonly HashAlgorithmType hashAlgorithmType = HashAlgorithmType.SHA256;
        private readonly Pkcs7Signer signer;
        public TestCertificateSigner()
        {
            // Loads test.pfx by relative path with a fixed password, so the file must be reachable
            // from the working directory.
            signer = new Pkcs7Signer("test.pfx", "1234");
        }
        public byte[] GetSignature(byte[] digest)
        {
            string hashAlgorithmOid = PdfHashAlgorithmUtils.GetHashOid(hashAlgorithmType);
            return signer.BuildSignature(digest, hashAlgorithmOid);
        }

        public ExternalSignerData GetSignerData()
        {
            // PKCS#7 signature type with 8000 as the size value and no responder URIs.
            return new ExternalSignerData(ExternalSignatureType.Pkcs7, 8000, null, null);
        }
    }
}
