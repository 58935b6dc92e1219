// Stand-in for DevExpress (no registry serves it): the object identifier (OID) of a digest
// algorithm, as a CMS signature names it.
using System;
using DevExpress.Office.DigitalSignatures;

namespace DevExpress.Pdf.Native
{
	public static class PdfHashAlgorithmUtils
	{
		public static string GetHashOid(HashAlgorithmType hashAlgorithm)
		{
			switch (hashAlgorithm)
			{
				case HashAlgorithmType.SHA256: return "2.16.840.1.101.3.4.2.1";
				default: throw new ArgumentOutOfRangeException(nameof(hashAlgorithm));
			}
		}
	}
}
