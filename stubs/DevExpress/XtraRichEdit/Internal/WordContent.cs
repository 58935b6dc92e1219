// Stand-in for DevExpress (no registry serves it): the content of a rich text document kept in its
// file format (OpenXml package or RTF text), with its plain text and fields, and the mail merge.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;

namespace DevExpress.XtraRichEdit.Internal
{
	internal abstract class WordContent
	{
		public abstract DocumentFormat Format { get; }

		/// <summary>Plain text with field codes and results in place.</summary>
		public string Text { get; protected set; } = string.Empty;

		public List<FieldSpan> Fields { get; protected set; } = new List<FieldSpan>();

		public abstract void Save(Stream stream);

		/// <summary>
		/// One copy of the content per row, each starting on a new page, with every MERGEFIELD
		/// whose name is a column replaced by the row's value.
		/// </summary>
		public abstract WordContent MailMerge(DataTable table, bool copyTemplateStyles);

		public static WordContent Load(Stream stream, DocumentFormat format)
		{
			switch (format)
			{
				case DocumentFormat.OpenXml:
					return new OpenXmlContent(ReadAll(stream));
				case DocumentFormat.Rtf:
					return new RtfContent(RtfContent.FileEncoding.GetString(ReadAll(stream)));
				default:
					throw new NotSupportedException($"Documents in the format {format} can't be read.");
			}
		}

		public static WordContent CreateEmpty(DocumentFormat format)
		{
			switch (format)
			{
				case DocumentFormat.OpenXml:
					return OpenXmlContent.CreateEmpty();
				case DocumentFormat.Rtf:
					return new RtfContent("{\\rtf1\\ansi\\deff0\\pard\\par}");
				default:
					throw new NotSupportedException($"Documents in the format {format} can't be written.");
			}
		}

		internal static string ValueText(object value)
		{
			return value == null || value == DBNull.Value ? string.Empty : Convert.ToString(value);
		}

		private static byte[] ReadAll(Stream stream)
		{
			using (var buffer = new MemoryStream())
			{
				stream.CopyTo(buffer);
				return buffer.ToArray();
			}
		}
	}
}
