// Stand-in for DevExpress (no registry serves it): describes a signature whose value is made
// outside (deferred signing).
using DevExpress.Office.DigitalSignatures;

namespace DevExpress.Pdf
{
	public class PdfDeferredSignatureBuilder
	{
		public PdfDeferredSignatureBuilder(ExternalSignerInfo signerInfo, PdfSignatureFieldInfo fieldInfo)
		{
			SignerInfo = signerInfo;
			FieldInfo = fieldInfo;
		}

		internal ExternalSignerInfo SignerInfo { get; }
		internal PdfSignatureFieldInfo FieldInfo { get; }

		public string Location { get; set; }
		public string Reason { get; set; }
		public string ContactInfo { get; set; }
		public string Name { get; set; }
	}
}
