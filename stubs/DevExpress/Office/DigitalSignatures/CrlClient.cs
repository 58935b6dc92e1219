// Stand-in for DevExpress (no registry serves it): downloads the CRLs at the given addresses
// (HTTP GET), once per client.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace DevExpress.Office.DigitalSignatures
{
	public class CrlClient : ICrlClient
	{
		private readonly List<Uri> uris;
		private List<byte[]> crls;

		/// <param name="uris">Addresses of the CRLs; null or empty gives no CRL.</param>
		public CrlClient(IEnumerable<Uri> uris)
		{
			this.uris = uris?.Where(u => u != null).ToList() ?? new List<Uri>();
		}

		public IList<byte[]> GetEncodedCrls(byte[] certificate, byte[] issuerCertificate)
		{
			if (crls == null)
			{
				crls = new List<byte[]>();
				foreach (var uri in uris)
				{
					using (var client = new WebClient())
					{
						var data = client.DownloadData(uri);
						// Checks that the answer is a CRL before it goes into the document.
						new Org.BouncyCastle.X509.X509CrlParser().ReadCrl(data);
						crls.Add(data);
					}
				}
			}
			return crls;
		}
	}
}
