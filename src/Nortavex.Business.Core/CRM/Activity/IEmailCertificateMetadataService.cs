/*
 * Declares a lookup of certificate metadata by email certificate id.
 */
namespace Nortavex.Business.CRM.Activity
{
	public interface IEmailCertificateMetadataService
	{
		EmailCertificateMetadata GetCertificateMetadata(long emailСertificateId);
	}
}
