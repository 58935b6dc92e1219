// Stand-in for DevExpress (no registry serves it): the inline pictures of a document.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using DevExpress.Office.Utils;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class DocumentImage
	{
		private readonly NativeDocument document;
		private readonly ImageData data;
		private readonly int position;

		internal DocumentImage(NativeDocument document, ImageData data, int position)
		{
			this.document = document;
			this.data = data;
			this.position = position;
		}

		public OfficeImage Image => new OfficeImage(data.Image, data.Uri, data.Bytes);
		public DocumentRange Range => document.NewRange(position, 1);
		public float ScaleX { get => data.ScaleX; set { data.ScaleX = value; document.Model.OnChanged(); } }
		public float ScaleY { get => data.ScaleY; set { data.ScaleY = value; document.Model.OnChanged(); } }
		public string Uri => data.Uri;
	}

	/// <summary>The picture to insert: from a file or URI, or an image.</summary>
	public class DocumentImageSource
	{
		internal ImageData Data { get; private set; }

		public static DocumentImageSource FromUri(string uri, IServiceProvider serviceProvider)
		{
			// Reads the bytes straight from a local path or file URI and ignores the service
			// provider, whereas DevExpress can obtain the image data through the services that
			// provider offers.
			byte[] bytes = File.ReadAllBytes(uri.StartsWith("file:", StringComparison.OrdinalIgnoreCase) ? new Uri(uri).LocalPath : uri);
			return new DocumentImageSource { Data = new ImageData { Bytes = bytes, Image = System.Drawing.Image.FromStream(new MemoryStream(bytes)), Uri = uri } };
		}

		internal static DocumentImageSource FromImage(Image image) => new DocumentImageSource { Data = new ImageData { Image = image } };
	}

	public class ReadOnlyDocumentImageCollection : IEnumerable<DocumentImage>
	{
		private readonly List<DocumentImage> items;

		internal ReadOnlyDocumentImageCollection(List<DocumentImage> items)
		{
			this.items = items;
		}

		public int Count => items.Count;
		public DocumentImage this[int index] => items[index];
		public IEnumerator<DocumentImage> GetEnumerator() => items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
	}

	public class DocumentImageCollection : IEnumerable<DocumentImage>
	{
		private readonly NativeDocument document;

		internal DocumentImageCollection(NativeDocument document)
		{
			this.document = document;
		}

		private IEnumerable<DocumentImage> In(int start, int end)
		{
			var elems = document.Model.Elems;
			for (int i = start; i < end && i < elems.Count; i++)
				if (elems[i].Image != null)
					yield return new DocumentImage(document, elems[i].Image, i);
		}

		public int Count => In(0, int.MaxValue).Count();

		public ReadOnlyDocumentImageCollection Get(DocumentRange range) => new ReadOnlyDocumentImageCollection(In(range.Start.ToInt(), range.End.ToInt()).ToList());

		public DocumentImage Insert(DocumentPosition position, Image image) => Insert(position, DocumentImageSource.FromImage(image));

		public DocumentImage Insert(DocumentPosition position, DocumentImageSource source)
		{
			var model = document.Model;
			int pos = model.ClampInsert(position.ToInt());
			var data = source.Data.Clone();
			model.InsertElems(pos, new List<Elem> { new Elem { Ch = DocModel.ObjectChar, Fmt = model.FormatAt(pos), Image = data } });
			return new DocumentImage(document, data, pos);
		}

		public IEnumerator<DocumentImage> GetEnumerator() => In(0, int.MaxValue).GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}
