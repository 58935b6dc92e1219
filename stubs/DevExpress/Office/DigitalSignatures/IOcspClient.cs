// Stand-in for DevExpress (no registry serves it): asks an OCSP responder about a certificate for
// the Document Security Store.
namespace DevExpress.Office.DigitalSignatures
{
	public interface IOcspClient
	{
		/// <summary>The DER OCSPResponse for the certificate, or null where no responder is set.</summary>
		byte[] GetEncodedOcspResponse(byte[] certificate, byte[] issuerCertificate);
	}
}
