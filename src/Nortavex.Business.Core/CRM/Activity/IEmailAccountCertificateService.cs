/*
 * Declares fetching an email account's X509 certificate by account id, either alone or together
 * with its trust chain.
 */
using System.Security.Cryptography.X509Certificates;

namespace Nortavex.Business.CRM.Activity
{
	public interface IEmailAccountCertificateService
	{
		X509Certificate2 GetCertificate(long emailAccountId);
		EmailAccountCertificate GetCertificateWithTrustChain(long emailAccountId);
	}
}
