/*
 * Gives each test a temporary folder that Dispose deletes, with helpers to build paths in it and
 * to write a solid PNG or a multi-page uncompressed RGB TIFF. The TIFF is built byte by byte. Each
 * page's pixel data is written first, then its directory, and the offset to that directory is
 * patched back into the previous pointer.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace Nortavex.DocumentServer.Tests
{
	/// <summary>A temporary folder per test, removed afterwards.</summary>
	public sealed class TestFiles : IDisposable
	{
		public TestFiles()
		{
			// A fresh GUID in the name keeps parallel tests apart.
			Folder = Path.Combine(Path.GetTempPath(), "docserver-tests-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(Folder);
		}

		public string Folder { get; }

		public string PathOf(string name) => Path.Combine(Folder, name);

		public string Png(string name, int width, int height, Color color)
		{
			using (var bitmap = Filled(width, height, color))
			{
				var path = PathOf(name);
				bitmap.Save(path, ImageFormat.Png);
				return path;
			}
		}

		/// <summary>
		/// A multi-page TIFF (uncompressed RGB) with one page per colour, written by hand because
		/// Mono's GDI+ can't add frames to an image.
		/// </summary>
		public string Tiff(string name, int width, int height, params Color[] pages)
		{
			var path = PathOf(name);
			using (var stream = new FileStream(path, FileMode.Create))
			using (var writer = new BinaryWriter(stream))
			{
				// "II" marks little-endian byte order, and 42 is the TIFF magic number.
				writer.Write(new[] { (byte)'I', (byte)'I' });
				writer.Write((ushort)42);
				// Remembers where the offset of the first directory goes, so it can be patched
				// once that directory's position is known.
				long nextIfdPointer = stream.Position;
				writer.Write(0u);
				foreach (var color in pages)
				{
					long bitsPerSample = stream.Position;
					// Three bits-per-sample values do not fit in one directory entry, so they are
					// stored here and referenced by offset.
					writer.Write(new ushort[] { 8, 8, 8 }.SelectMany(BitConverter.GetBytes).ToArray());
					long data = stream.Position;
					// One uncompressed strip of R, G, B bytes per pixel, for example 30 by 40
					// gives 3600 bytes.
					for (int i = 0; i < width * height; i++)
						writer.Write(new[] { color.R, color.G, color.B });
					// Pads to an even offset, because TIFF directories must start on a word
					// boundary.
					if (stream.Position % 2 == 1)
						writer.Write((byte)0);
					long ifd = stream.Position;
					// Writes this directory's offset into the pointer left by the header or by the
					// previous page, then returns to the directory.
					stream.Position = nextIfdPointer;
					writer.Write((uint)ifd);
					stream.Position = ifd;
					var entries = new (ushort Tag, ushort Type, uint Count, uint Value)[]
					{
						(256, 4, 1, (uint)width), (257, 4, 1, (uint)height), (258, 3, 3, (uint)bitsPerSample),
						(259, 3, 1, 1), (262, 3, 1, 2), (273, 4, 1, (uint)data), (277, 3, 1, 3),
						(278, 4, 1, (uint)height), (279, 4, 1, (uint)(width * height * 3))
					};
					writer.Write((ushort)entries.Length);
					foreach (var e in entries)
					{
						writer.Write(e.Tag);
						writer.Write(e.Type);
						writer.Write(e.Count);
						// A single SHORT sits in the first two bytes of the four-byte value field,
						// padded with zero; other values fill all four bytes.
						if (e.Type == 3 && e.Count == 1)
						{
							writer.Write((ushort)e.Value);
							writer.Write((ushort)0);
						}
						else
							writer.Write(e.Value);
					}
					// The next-directory pointer stays 0 unless another page patches it, which
					// ends the chain.
					nextIfdPointer = stream.Position;
					writer.Write(0u);
				}
			}
			return path;
		}

		public static Bitmap Filled(int width, int height, Color color)
		{
			var bitmap = new Bitmap(width, height, PixelFormat.Format24bppRgb);
			using (var graphics = Graphics.FromImage(bitmap))
				graphics.Clear(color);
			return bitmap;
		}

		public void Dispose()
		{
			// An IOException is swallowed so cleanup never fails a test.
			try { Directory.Delete(Folder, true); } catch (IOException) { }
		}
	}
}
