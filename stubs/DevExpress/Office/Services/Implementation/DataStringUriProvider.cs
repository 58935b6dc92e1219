// Stand-in for DevExpress (no registry serves it): puts pictures into exported HTML as data URIs.
using System;
using System.Drawing.Imaging;
using System.IO;
using DevExpress.Office.Utils;

namespace DevExpress.Office.Services.Implementation
{
	public class DataStringUriProvider : IUriProvider
	{
		public string CreateCssUri(string rootUri, string styleText, string relativeUri) => string.Empty;

		public string CreateImageUri(string rootUri, OfficeImage image, string relativeUri)
		{
			if (image?.NativeImage == null)
				return image?.Uri ?? string.Empty;
			using (var ms = new MemoryStream())
			{
				image.NativeImage.Save(ms, ImageFormat.Png);
				return "data:image/png;base64," + Convert.ToBase64String(ms.ToArray());
			}
		}
	}
}
