/*
 * Holds the portal URL, user credentials and certificate subject for the update context.
 */
namespace Nortavex.PrimeUpdate
{
	using System;
	using System.Xml.Serialization;

	[Serializable]
	public class PortalConnectionInfo
	{
		public string Url { get; set; }
		public string User { get; set; }
		public string Password { get; set; }
		public string CertificateSubject { get; set; }
	}
}
