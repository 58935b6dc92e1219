// Stand-in for DevExpress (no registry serves it): fetches certificate revocation lists for the
// Document Security Store.
using System.Collections.Generic;

namespace DevExpress.Office.DigitalSignatures
{
	public interface ICrlClient
	{
		/// <summary>DER-encoded CRLs for the certificate (both DER encoded).</summary>
		IList<byte[]> GetEncodedCrls(byte[] certificate, byte[] issuerCertificate);
	}
}
