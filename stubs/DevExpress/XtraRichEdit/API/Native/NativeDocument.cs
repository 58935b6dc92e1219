// Stand-in for DevExpress (no registry serves it): the document that the document server and the
// rich edit control hand out, working on the document model.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using DevExpress.Office.Services;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class NativeDocument : Document
	{
		private readonly DocModel model = new DocModel();
		private int selectionStart, selectionLength, updates;

		internal NativeDocument()
		{
			Paragraphs = new ParagraphCollection(this);
			Bookmarks = new BookmarkCollection(this);
			Hyperlinks = new HyperlinkCollection(this);
			Images = new DocumentImageCollection(this);
			Tables = new TableCollection(this);
			NumberingLists = new NumberingListCollection(this);
			AbstractNumberingLists = new AbstractNumberingListCollection(this);
			DefaultCharacterProperties = new CharacterProperties(() => new List<CharFmt> { Model.DefaultChar }, Changed);
			DefaultParagraphProperties = new ParagraphProperties(() => new List<ParaFmt> { Model.DefaultPara }, Changed);
		}

		/// <summary>Brings the model up to date before it is read (the control's typed text).</summary>
		internal Action BeforeAccess;
		/// <summary>Gives the data of a picture by its URI (the registered URI stream providers).</summary>
		internal Func<string, Stream> ResolveUri;
		/// <summary>Whether pictures are read from HTML.</summary>
		internal Func<bool> InlinePictures = () => true;
		/// <summary>The selection of the control that shows the document, if any.</summary>
		internal Func<Tuple<int, int>> GetSelection;
		internal Action<int, int> SetSelection;
		/// <summary>Called with the options before an export (the control's BeforeExport).</summary>
		internal Action<DocumentExporterOptions> BeforeExport;
		/// <summary>Raised when an update ends (or after a change outside an update).</summary>
		internal event EventHandler Updated;

		internal virtual DocModel Model
		{
			get
			{
				BeforeAccess?.Invoke();
				return model;
			}
		}

		internal DocModel RawModel => model;

		internal bool Updating => updates > 0;

		private void Changed() => model.OnChanged();

		internal DocumentRange NewRange(int start, int length) => new DocumentRange(start, length, this);

		/// <summary>
		/// This base class gives a new, empty field list on every call, unlike a DevExpress
		/// document, whose Fields lists the fields it holds.
		/// </summary>
		public virtual FieldCollection Fields => new FieldCollection(new List<Field>());

		public virtual string GetText(DocumentRange range) => Model.GetText(range.Start.ToInt(), range.Length);

		public DocumentRange Range => NewRange(0, Model.Length);

		public DocumentRange Selection
		{
			get
			{
				var s = GetSelection?.Invoke() ?? Tuple.Create(selectionStart, selectionLength);
				int start = Math.Min(s.Item1, Model.Length), length = Math.Min(s.Item2, Model.Length - start);
				return NewRange(start, length);
			}
			set
			{
				Model.CheckRange(value.Start.ToInt(), value.Length);
				selectionStart = value.Start.ToInt();
				selectionLength = value.Length;
				SetSelection?.Invoke(selectionStart, selectionLength);
			}
		}

		public DocumentPosition CaretPosition
		{
			get => Selection.End;
			set => Selection = NewRange(value.ToInt(), 0);
		}

		public bool IsEmpty => Model.IsEmpty;

		public string Text
		{
			get => Model.PlainText;
			set => Model.SetPlainText(value);
		}

		public string RtfText
		{
			get => RtfWriter.Write(Model);
			set => Model.Assign(string.IsNullOrEmpty(value) ? new DocModel() : RtfReader.Read(value));
		}

		public string HtmlText
		{
			get => GetHtmlText(Range, null);
			set => Model.Assign(ReadHtml(value));
		}

		/// <summary>The address relative picture sources of HTML are read against.</summary>
		internal string SourceUri;

		internal DocModel ReadHtml(string html) => HtmlReader.Read(html, Resolve, InlinePictures());

		private Stream Resolve(string uri)
		{
			var stream = ResolveUri?.Invoke(uri);
			if (stream == null && !string.IsNullOrEmpty(SourceUri) && !System.Uri.IsWellFormedUriString(uri, UriKind.Absolute))
			{
				string path = Path.Combine(SourceUri, uri.Replace('/', Path.DirectorySeparatorChar));
				stream = ResolveUri?.Invoke(path) ?? (File.Exists(path) ? File.OpenRead(path) : null);
			}
			return stream;
		}

		public ParagraphCollection Paragraphs { get; }
		public BookmarkCollection Bookmarks { get; }
		public HyperlinkCollection Hyperlinks { get; }
		public DocumentImageCollection Images { get; }
		public TableCollection Tables { get; }
		/// <summary>
		/// Holds a single section, and any index other than zero throws, whereas a DevExpress
		/// document can have several sections.
		/// </summary>
		public SectionCollection Sections { get; } = new SectionCollection();
		public NumberingListCollection NumberingLists { get; }
		public AbstractNumberingListCollection AbstractNumberingLists { get; }
		public CharacterProperties DefaultCharacterProperties { get; }
		public ParagraphProperties DefaultParagraphProperties { get; }

		public void BeginUpdate() => updates++;

		public void EndUpdate()
		{
			if (updates > 0 && --updates == 0)
				Updated?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>A range within the document: a range past its end is cut at the end (and is empty there).</summary>
		public DocumentRange CreateRange(int start, int length)
		{
			int size = Model.Length;
			start = Math.Max(0, Math.Min(start, size));
			return NewRange(start, Math.Max(0, Math.Min(length, size - start)));
		}

		public DocumentRange CreateRange(DocumentPosition start, int length) => CreateRange(start.ToInt(), length);

		public DocumentPosition CreatePosition(int position)
		{
			Model.CheckRange(position, 0);
			return new DocumentPosition(position, this);
		}

		public CharacterProperties BeginUpdateCharacters(DocumentRange range) => BeginUpdateCharacters(range.Start, range.Length);

		public CharacterProperties BeginUpdateCharacters(DocumentPosition position, int length)
		{
			int from = position.ToInt();
			Model.CheckRange(from, length);
			BeginUpdate();
			return new CharacterProperties(() =>
			{
				var elems = Model.Elems.Skip(from).Take(length).ToList();
				var text = elems.Where(e => e.Ch != DocModel.ParagraphMark).ToList();
				return (text.Count > 0 ? text : elems).Select(e => e.Fmt).ToList();
			}, Changed);
		}

		public void EndUpdateCharacters(CharacterProperties properties) => EndUpdate();

		public ParagraphProperties BeginUpdateParagraphs(DocumentRange range)
		{
			BeginUpdate();
			var paragraphs = Paragraphs.Get(range).Select(p => p.Index).ToList();
			return new ParagraphProperties(() => paragraphs.Select(i => Model.ParagraphFormat(i)).ToList(), Changed);
		}

		public void EndUpdateParagraphs(ParagraphProperties properties) => EndUpdate();

		public DocumentRange InsertText(DocumentPosition position, string text)
		{
			var m = Model;
			int pos = m.ClampInsert(position.ToInt());
			var elems = m.MakeElems(text, m.FormatAt(pos), m.ParagraphFormat(m.ParagraphIndexAt(pos)));
			m.InsertElems(pos, elems);
			return NewRange(pos, elems.Count);
		}

		public DocumentRange InsertRtfText(DocumentPosition position, string rtf) => InsertRtfText(position, rtf, InsertOptions.KeepSourceFormatting);

		public DocumentRange InsertRtfText(DocumentPosition position, string rtf, InsertOptions options) =>
			InsertModel(position.ToInt(), RtfReader.Read(rtf), options, false);

		public DocumentRange InsertHtmlText(DocumentPosition position, string html) => InsertHtmlText(position, html, InsertOptions.KeepSourceFormatting);

		public DocumentRange InsertHtmlText(DocumentPosition position, string html, InsertOptions options) =>
			InsertModel(position.ToInt(), ReadHtml(html), options, false);

		private DocumentRange InsertModel(int position, DocModel other, InsertOptions options, bool withFinalMark)
		{
			var m = Model;
			int pos = m.ClampInsert(position);
			// Only MatchDestinationFormatting and KeepTextOnly pass the destination format here,
			// so UseDestinationStyles is handled like KeepSourceFormatting, while in DevExpress it
			// gives inserted text the destination's styles of the same name.
			int count = m.InsertModel(pos, other, withFinalMark, options == InsertOptions.MatchDestinationFormatting || options == InsertOptions.KeepTextOnly ? m.FormatAt(pos) : null);
			return NewRange(pos, count);
		}

		public DocumentRange InsertDocumentContent(DocumentPosition position, DocumentRange source)
		{
			var from = source.Owner as NativeDocument ?? this;
			return InsertModel(position.ToInt(), from.Model.Extract(source.Start.ToInt(), source.Length), InsertOptions.KeepSourceFormatting, false);
		}

		public DocumentRange AppendText(string text) => InsertText(new DocumentPosition(Model.Length - 1), text);

		/// <summary>The appended RTF brings its final paragraph mark along.</summary>
		public DocumentRange AppendRtfText(string rtf) => AppendRtfText(rtf, InsertOptions.KeepSourceFormatting);

		public DocumentRange AppendRtfText(string rtf, InsertOptions options) => InsertModel(Model.Length - 1, RtfReader.Read(rtf), options, true);

		public DocumentRange AppendHtmlText(string html) => InsertModel(Model.Length - 1, ReadHtml(html), InsertOptions.KeepSourceFormatting, false);

		public void Delete(DocumentRange range) => Model.Delete(range.Start.ToInt(), range.Length);

		/// <summary>The new text takes the formatting of the first replaced character.</summary>
		public DocumentRange Replace(DocumentRange range, string text)
		{
			var m = Model;
			int start = range.Start.ToInt();
			m.CheckRange(start, range.Length);
			var fmt = range.Length > 0 && m.Elems[start].Ch != DocModel.ParagraphMark ? m.Elems[start].Fmt.Clone() : m.FormatAt(start);
			BeginUpdate();
			try
			{
				m.Delete(start, range.Length);
				var elems = m.MakeElems(text, fmt, m.ParagraphFormat(m.ParagraphIndexAt(start)));
				m.InsertElems(start, elems);
				return NewRange(start, elems.Count);
			}
			finally
			{
				EndUpdate();
			}
		}

		public DocumentRange[] FindAll(string text, SearchOptions options)
		{
			var result = new List<DocumentRange>();
			if (string.IsNullOrEmpty(text))
				return result.ToArray();
			var m = Model;
			string plain = new string(m.Elems.Select(e => e.Ch).ToArray());
			var comparison = (options & SearchOptions.MatchCase) != 0 ? StringComparison.Ordinal : StringComparison.CurrentCultureIgnoreCase;
			int at = 0;
			while ((at = plain.IndexOf(text, at, comparison)) >= 0)
			{
				bool whole = (options & SearchOptions.WholeWord) == 0 ||
					((at == 0 || !char.IsLetterOrDigit(plain[at - 1])) && (at + text.Length >= plain.Length || !char.IsLetterOrDigit(plain[at + text.Length])));
				if (whole)
					result.Add(NewRange(at, text.Length));
				at += whole ? text.Length : 1;
			}
			return result.ToArray();
		}

		public DocumentRange[] FindAll(System.Text.RegularExpressions.Regex regex)
		{
			string plain = new string(Model.Elems.Select(e => e.Ch).ToArray());
			return regex.Matches(plain).Cast<System.Text.RegularExpressions.Match>().Where(m => m.Length > 0).Select(m => NewRange(m.Index, m.Length)).ToArray();
		}

		public int ReplaceAll(string text, string replaceWith, SearchOptions options)
		{
			var found = FindAll(text, options);
			BeginUpdate();
			try
			{
				foreach (var range in found.AsEnumerable().Reverse())
					Replace(range, replaceWith);
			}
			finally
			{
				EndUpdate();
			}
			return found.Length;
		}

		public string GetRtfText(DocumentRange range)
		{
			BeforeExport?.Invoke(new RtfDocumentExporterOptions());
			return RtfWriter.Write(Model.Extract(range.Start.ToInt(), range.Length));
		}

		public string GetHtmlText(DocumentRange range, IUriProvider provider) => GetHtmlText(range, provider, null);

		public string GetHtmlText(DocumentRange range, IUriProvider provider, HtmlDocumentExporterOptions options)
		{
			options = options ?? new HtmlDocumentExporterOptions();
			BeforeExport?.Invoke(options);
			return HtmlWriter.Write(Model, range.Start.ToInt(), range.Length, provider, options);
		}

		/// <summary>Colours the tokens' text; the other text gets the default colours back.</summary>
		public void ApplySyntaxHighlight(List<SyntaxHighlightToken> tokens)
		{
			var m = Model;
			foreach (var e in m.Elems)
				e.Fmt.ForeColor = e.Fmt.BackColor = null;
			foreach (var token in tokens)
				for (int i = Math.Max(0, token.Start); i < token.End && i < m.Length; i++)
				{
					m.Elems[i].Fmt.ForeColor = token.Properties.ForeColor;
					m.Elems[i].Fmt.BackColor = token.Properties.BackColor;
				}
			HighlightApplied?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>Raised after a syntax highlight, which repaints but is no edit.</summary>
		internal event EventHandler HighlightApplied;
	}
}
