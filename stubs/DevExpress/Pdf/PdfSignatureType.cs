// Stand-in for DevExpress (no registry serves it): the format of a PDF signature (the numbers are
// relied on by callers that cast their own enums to it).
namespace DevExpress.Pdf
{
	public enum PdfSignatureType
	{
		/// <summary>adbe.pkcs7.detached</summary>
		Pkcs7 = 0,
		/// <summary>ETSI.CAdES.detached</summary>
		PAdES = 1,
		/// <summary>ETSI.RFC3161 document time stamp</summary>
		Timestamp = 2
	}
}
