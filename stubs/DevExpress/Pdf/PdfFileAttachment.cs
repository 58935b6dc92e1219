// Stand-in for DevExpress (no registry serves it): a file embedded in a PDF document.
namespace DevExpress.Pdf
{
	public class PdfFileAttachment
	{
		internal PdfFileAttachment(string fileName, string mimeType, byte[] data)
		{
			FileName = fileName;
			MimeType = mimeType;
			Data = data;
		}

		public string FileName { get; }
		public string MimeType { get; }
		public byte[] Data { get; }
	}
}
