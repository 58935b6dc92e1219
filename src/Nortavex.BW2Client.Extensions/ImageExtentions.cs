/*
 * Serializes an image to a byte array through the standard ImageConverter.
 */
using System.Drawing;

namespace Nortavex.BW2Client.Extensions
{
	public static class ImageExtentions
	{
		public static byte[] ConvertToBytes(this Image source)
		{
			var converter = new ImageConverter();
			return (byte[])converter.ConvertTo(source, typeof(byte[]));
		}
	}
}
