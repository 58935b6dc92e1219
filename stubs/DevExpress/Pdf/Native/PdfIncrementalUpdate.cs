// Stand-in for DevExpress (no registry serves it): appends changed and new objects of a PDFsharp
// document to the bytes it was read from as an incremental update (objects, cross-reference
// section, trailer with /Prev), so the bytes before stay as they were (signatures stay valid).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using SharpDocument = PdfSharp.Pdf.PdfDocument;

namespace DevExpress.Pdf.Native
{
	internal static class PdfIncrementalUpdate
	{
		/// <summary>
		/// The current bytes followed by the written objects, a cross-reference section for them
		/// and a trailer that points back to the previous one.
		/// </summary>
		public static byte[] Append(byte[] content, SharpDocument document, List<PdfObject> written)
		{
			var latin1 = Encoding.GetEncoding("ISO-8859-1");
			string text = latin1.GetString(content);
			int startxrefAt = text.LastIndexOf("startxref", StringComparison.Ordinal);
			var prevMatch = Regex.Match(text.Substring(startxrefAt), @"startxref\s+(\d+)");
			long prev = long.Parse(prevMatch.Groups[1].Value);
			string lastTrailer = text.Substring((int)prev, startxrefAt - (int)prev);
			string info = Regex.Match(lastTrailer, @"/Info\s*(\d+\s+\d+\s+R)").Groups[1].Value;
			string id = Regex.Match(lastTrailer, @"/ID\s*\[[^\]]*\]").Value;
			int size = Math.Max(int.TryParse(Regex.Match(lastTrailer, @"/Size\s+(\d+)").Groups[1].Value, out var s) ? s : 0,
				document.Internals.GetAllObjects().Max(o => PdfInternals.GetObjectNumber(o)) + 1);

			using (var output = new MemoryStream())
			{
				output.Write(content, 0, content.Length);
				if (content.Length > 0 && content[content.Length - 1] != '\n')
					output.WriteByte((byte)'\n');
				var offsets = new SortedDictionary<int, KeyValuePair<long, int>>();
				foreach (var item in written)
				{
					offsets[PdfInternals.GetObjectNumber(item)] = new KeyValuePair<long, int>(output.Position, PdfInternals.GenerationNumber(item));
					document.Internals.WriteObject(output, item);
				}
				long xrefAt = output.Position;
				var xref = new StringBuilder("xref\n0 1\n0000000000 65535 f \n");
				foreach (var entry in offsets)
					xref.Append(entry.Key).Append(" 1\n").Append(entry.Value.Key.ToString("D10")).Append(' ').Append(entry.Value.Value.ToString("D5")).Append(" n \n");
				var catalog = document.Internals.Catalog;
				xref.Append("trailer\n<</Size ").Append(size).Append("/Root ").Append(PdfInternals.GetObjectNumber(catalog)).Append(' ').Append(PdfInternals.GenerationNumber(catalog)).Append(" R");
				if (info.Length > 0)
					xref.Append("/Info ").Append(info);
				xref.Append(id).Append("/Prev ").Append(prev).Append(">>\nstartxref\n").Append(xrefAt).Append("\n%%EOF\n");
				var tail = latin1.GetBytes(xref.ToString());
				output.Write(tail, 0, tail.Length);
				return output.ToArray();
			}
		}
	}
}
