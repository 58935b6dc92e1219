// Stand-in for DevExpress (no registry serves it): the services of a document server or a rich
// edit control, and the loading of documents from files and streams.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class ServiceContainer
	{
		private readonly Dictionary<Type, object> services = new Dictionary<Type, object>();

		public object Get(Type type) => services.TryGetValue(type, out object service) ? service : null;

		public void Add(Type type, object service)
		{
			if (services.ContainsKey(type))
				throw new ArgumentException($"A service of type {type} is registered already.");
			services[type] = service;
		}

		public void Remove(Type type) => services.Remove(type);

		public void Replace(Type type, object service) => services[type] = service;
	}

	internal static class DocumentLoader
	{
		public static DocumentFormat FormatOf(string fileName)
		{
			switch (Path.GetExtension(fileName).ToLowerInvariant())
			{
				case ".rtf": return DocumentFormat.Rtf;
				case ".htm":
				case ".html": return DocumentFormat.Html;
				case ".docx": return DocumentFormat.OpenXml;
				case ".doc": return DocumentFormat.Doc;
				default: return DocumentFormat.PlainText;
			}
		}

		/// <summary>Reads the stream into the document (Word documents as their plain text).</summary>
		public static void Load(NativeDocument document, Stream stream, DocumentFormat format)
		{
			var bytes = new MemoryStream();
			stream.CopyTo(bytes);
			switch (format)
			{
				case DocumentFormat.Rtf:
					document.RtfText = RtfContent.FileEncoding.GetString(bytes.ToArray());
					break;
				case DocumentFormat.Html:
					document.HtmlText = Decode(bytes.ToArray());
					break;
				case DocumentFormat.PlainText:
					document.Text = Decode(bytes.ToArray());
					break;
				// OpenXml documents keep only their plain text here, and a Doc document throws
				// NotSupportedException, while DevExpress reads both formats with their
				// formatting.
				case DocumentFormat.OpenXml:
					document.Text = new OpenXmlContent(bytes.ToArray()).Text;
					break;
				default:
					throw new NotSupportedException($"Documents in the format {format} can't be read.");
			}
		}

		private static string Decode(byte[] bytes)
		{
			using (var reader = new StreamReader(new MemoryStream(bytes), Encoding.UTF8, true))
				return reader.ReadToEnd();
		}
	}
}
