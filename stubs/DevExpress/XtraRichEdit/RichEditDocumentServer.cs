// Stand-in for DevExpress (no registry serves it): a rich text document without a user interface:
// RTF, HTML and plain text in and out, the document API, and the URI stream service that gives
// HTML pictures.
using System;
using System.IO;
using DevExpress.Office.Services;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit
{
	public class RichEditDocumentServer : IDisposable, IServiceProvider
	{
		private readonly NativeDocument document = new NativeDocument();
		private readonly ServiceContainer services = new ServiceContainer();

		public RichEditDocumentServer()
		{
			var uriStreams = new UriStreamService();
			services.Add(typeof(IUriStreamService), uriStreams);
			document.ResolveUri = uri => ((IUriStreamService)services.Get(typeof(IUriStreamService)))?.GetStream(uri);
			document.InlinePictures = () => Options.DocumentCapabilities.InlinePictures != DocumentCapability.Disabled;
		}

		public Document Document => document;

		public RichEditControlOptions Options { get; } = new RichEditControlOptions();

		public string Text
		{
			get => document.Text;
			set => document.Text = value;
		}

		public string RtfText
		{
			get => document.RtfText;
			set => document.RtfText = value;
		}

		public string HtmlText
		{
			get => document.GetHtmlText(document.Range, null, Options.Export.Html);
			set => document.HtmlText = value;
		}

		public T GetService<T>() where T : class => services.Get(typeof(T)) as T;

		public object GetService(Type serviceType) => services.Get(serviceType);

		public void LoadDocument(string fileName)
		{
			using (var stream = File.OpenRead(fileName))
			{
				document.SourceUri = Path.GetDirectoryName(Path.GetFullPath(fileName));
				DocumentLoader.Load(document, stream, DocumentLoader.FormatOf(fileName));
			}
		}

		public void LoadDocument(Stream stream, DocumentFormat format) => DocumentLoader.Load(document, stream, format);

		/// <summary>
		/// Disposing does nothing in this stub, while the DevExpress server releases its document
		/// when it is disposed.
		/// </summary>
		public void Dispose()
		{
		}
	}
}
