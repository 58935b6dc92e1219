// Stand-in for DevExpress (no registry serves it): sends an OCSP request (RFC 6960, HTTP POST) for
// a certificate to the given responder; BouncyCastle builds the request and reads the answer.
using System;
using System.Net;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.X509;

namespace DevExpress.Office.DigitalSignatures
{
	public class OcspClient : IOcspClient
	{
		private readonly Uri uri;

		/// <param name="uri">The responder; null gives no response.</param>
		public OcspClient(Uri uri)
		{
			this.uri = uri;
		}

		public byte[] GetEncodedOcspResponse(byte[] certificate, byte[] issuerCertificate)
		{
			if (uri == null)
				return null;

			var parser = new X509CertificateParser();
			var cert = parser.ReadCertificate(certificate);
			var issuer = parser.ReadCertificate(issuerCertificate);
			var generator = new OcspReqGenerator();
			generator.AddRequest(new CertificateID(CertificateID.DigestSha1, issuer, cert.SerialNumber));
			byte[] request = generator.Generate().GetEncoded();

			byte[] answer;
			using (var client = new WebClient())
			{
				client.Headers[HttpRequestHeader.ContentType] = "application/ocsp-request";
				answer = client.UploadData(uri, "POST", request);
			}
			var response = new OcspResp(answer);
			if (response.Status != OcspResponseStatus.Successful)
				throw new InvalidOperationException("The OCSP responder answered with status " + response.Status + ".");
			return answer;
		}
	}
}
