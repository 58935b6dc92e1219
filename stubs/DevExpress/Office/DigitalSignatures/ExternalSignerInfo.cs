// Stand-in for DevExpress (no registry serves it): what an external signer produces: the
// signature format, the space reserved for it and the digest algorithm.
using DevExpress.Pdf;

namespace DevExpress.Office.DigitalSignatures
{
	public class ExternalSignerInfo
	{
		public ExternalSignerInfo(PdfSignatureType type, int signatureSize, HashAlgorithmType hashAlgorithm)
		{
			Type = type;
			SignatureSize = signatureSize;
			HashAlgorithm = hashAlgorithm;
		}

		internal PdfSignatureType Type { get; }
		internal int SignatureSize { get; }
		internal HashAlgorithmType HashAlgorithm { get; }
	}
}
