// Stand-in for DevExpress (no registry serves it): supplies certificates of a signature's chain
// that the signature itself does not hold.
namespace DevExpress.Office.DigitalSignatures
{
	public interface ICertificateStoreProvider
	{
		/// <summary>Returns the DER certificate whose subject is the given DER-encoded name.</summary>
		byte[] GetCertificate(byte[] subjectDN);
	}
}
