// Stand-in for DevExpress (no registry serves it): the digest algorithm of a signature.
namespace DevExpress.Office.DigitalSignatures
{
	public enum HashAlgorithmType
	{
		SHA256
	}
}
