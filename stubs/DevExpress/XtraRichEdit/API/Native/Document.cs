// Stand-in for DevExpress (no registry serves it): the document of a document server or a rich
// edit control. Positions count characters; each paragraph ends with a mark that counts as one.
using System.Collections.Generic;
using DevExpress.Office.Services;
using DevExpress.XtraRichEdit.Export;

namespace DevExpress.XtraRichEdit.API.Native
{
	/// <summary>
	/// Declares only part of DevExpress's Document interface; members such as comments and shapes
	/// are absent here.
	/// </summary>
	public interface Document
	{
		FieldCollection Fields { get; }

		string GetText(DocumentRange range);

		DocumentRange Range { get; }
		DocumentRange Selection { get; set; }
		DocumentPosition CaretPosition { get; set; }
		bool IsEmpty { get; }
		string Text { get; set; }
		string RtfText { get; set; }
		string HtmlText { get; set; }

		ParagraphCollection Paragraphs { get; }
		BookmarkCollection Bookmarks { get; }
		HyperlinkCollection Hyperlinks { get; }
		DocumentImageCollection Images { get; }
		TableCollection Tables { get; }
		SectionCollection Sections { get; }
		NumberingListCollection NumberingLists { get; }
		AbstractNumberingListCollection AbstractNumberingLists { get; }
		CharacterProperties DefaultCharacterProperties { get; }
		ParagraphProperties DefaultParagraphProperties { get; }

		void BeginUpdate();
		void EndUpdate();
		DocumentRange CreateRange(int start, int length);
		DocumentRange CreateRange(DocumentPosition start, int length);
		DocumentPosition CreatePosition(int position);
		CharacterProperties BeginUpdateCharacters(DocumentRange range);
		CharacterProperties BeginUpdateCharacters(DocumentPosition position, int length);
		void EndUpdateCharacters(CharacterProperties properties);
		ParagraphProperties BeginUpdateParagraphs(DocumentRange range);
		void EndUpdateParagraphs(ParagraphProperties properties);

		DocumentRange InsertText(DocumentPosition position, string text);
		DocumentRange InsertRtfText(DocumentPosition position, string rtf);
		DocumentRange InsertRtfText(DocumentPosition position, string rtf, InsertOptions options);
		DocumentRange InsertHtmlText(DocumentPosition position, string html);
		DocumentRange InsertHtmlText(DocumentPosition position, string html, InsertOptions options);
		DocumentRange InsertDocumentContent(DocumentPosition position, DocumentRange source);
		DocumentRange AppendText(string text);
		DocumentRange AppendRtfText(string rtf);
		DocumentRange AppendRtfText(string rtf, InsertOptions options);
		DocumentRange AppendHtmlText(string html);
		void Delete(DocumentRange range);
		DocumentRange Replace(DocumentRange range, string text);
		int ReplaceAll(string text, string replaceWith, SearchOptions options);
		DocumentRange[] FindAll(string text, SearchOptions options);
		DocumentRange[] FindAll(System.Text.RegularExpressions.Regex regex);

		string GetRtfText(DocumentRange range);
		string GetHtmlText(DocumentRange range, IUriProvider provider);
		string GetHtmlText(DocumentRange range, IUriProvider provider, HtmlDocumentExporterOptions options);

		void ApplySyntaxHighlight(List<SyntaxHighlightToken> tokens);
	}
}
