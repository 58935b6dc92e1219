// Stand-in for DevExpress (no registry serves it): a picture of a document.
using System.Drawing;

namespace DevExpress.Office.Utils
{
	public class OfficeImage
	{
		internal OfficeImage(Image image, string uri, byte[] bytes)
		{
			NativeImage = image;
			Uri = uri;
			Bytes = bytes;
		}

		internal byte[] Bytes { get; }

		/// <summary>Where the picture came from (a file, a web address or a data URI), if known.</summary>
		public string Uri { get; }

		public Image NativeImage { get; }

		public float HorizontalResolution => NativeImage?.HorizontalResolution ?? 96f;

		public float VerticalResolution => NativeImage?.VerticalResolution ?? 96f;
	}
}
