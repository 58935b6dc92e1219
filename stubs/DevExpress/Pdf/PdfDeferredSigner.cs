// Stand-in for DevExpress (no registry serves it): a document prepared for signing, with space
// reserved for the signature; the signature made outside is written into that space.
using System;
using System.IO;
using System.Text;

namespace DevExpress.Pdf
{
	public class PdfDeferredSigner
	{
		private readonly byte[] prepared;
		private readonly int contentsStart;
		private readonly int contentsEnd;

		internal PdfDeferredSigner(byte[] prepared, int contentsStart, int contentsEnd, byte[] hashValue)
		{
			this.prepared = prepared;
			this.contentsStart = contentsStart;
			this.contentsEnd = contentsEnd;
			HashValue = hashValue;
		}

		/// <summary>Digest of the document without its /Contents gap, to be signed outside.</summary>
		public byte[] HashValue { get; }

		/// <summary>
		/// Writes the document with the signature in its reserved space to the stream.
		/// </summary>
		public void Sign(Stream stream, byte[] signature)
		{
			if (signature == null || signature.Length == 0)
				throw new ArgumentException("No signature was given.", nameof(signature));
			int reserved = (contentsEnd - contentsStart - 2) / 2;
			if (signature.Length > reserved)
				throw new InvalidOperationException($"The signature ({signature.Length} bytes) is larger than the space reserved for it ({reserved} bytes).");

			var result = (byte[])prepared.Clone();
			var hex = new StringBuilder(signature.Length * 2);
			foreach (var b in signature)
				hex.Append(b.ToString("X2"));
			Encoding.ASCII.GetBytes(hex.ToString(), 0, hex.Length, result, contentsStart + 1);
			stream.Write(result, 0, result.Length);
		}
	}
}
