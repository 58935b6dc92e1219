/*
 * Checks the formatted text converter's round trips between HTML, RTF and plain text, the merge of
 * several RTF entries, replacing content between named HTML bookmarks, and removing script blocks.
 * In each case checked, plain text separates paragraphs with CRLF.
 */
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class FormattedTextConverterTests
	{
		/// <summary>
		/// Two paragraphs, the first holding a HYPERLINK field whose shown text is Home.
		/// </summary>
		private const string LinkRtf = @"{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 See {\field{\*\fldinst{HYPERLINK ""http://example.test/"" }}{\fldrslt{Home}}} page\par Second line\par}";

		[Fact]
		public void Html_fragment_is_converted_to_a_div_and_back_to_the_same_text()
		{
			string html = FormattedTextConverter.ConvertToHtml("<p>Hello <b>bold</b> world</p><p>Next</p>", null, true);

			Assert.StartsWith("<div", html);
			// Bold tags come out as spans with an inline font-weight style inside a wrapping div.
			Assert.Contains("font-weight:bold;\">bold</span>", html);
			Assert.Equal("Hello bold world\r\nNext", FormattedTextConverter.ConvertHtmlToPlainText(html));
		}

		[Fact]
		public void Html_converted_to_rtf_keeps_its_text_and_formatting()
		{
			string rtf = FormattedTextConverter.ConvertHtmlToRtf("<p>Hello <b>bold</b></p><p>Next</p>", null);

			Assert.True(FormattedTextConverter.IsRtf(rtf));
			Assert.Contains(@"\b bold", rtf);
			Assert.Equal("Hello bold\r\nNext", FormattedTextConverter.ConvertRtfToPlainText(rtf));
		}

		[Fact]
		public void Rtf_to_plain_text_expands_hyperlinks_only_when_asked()
		{
			Assert.Equal("See Home page\r\nSecond line", FormattedTextConverter.ConvertRtfToPlainText(LinkRtf));
			// Passing true appends the link target in parentheses after the shown text.
			Assert.Equal("See Home (http://example.test/) page\r\nSecond line", FormattedTextConverter.ConvertRtfToPlainText(LinkRtf, true));
		}

		[Fact]
		public void Merged_rtf_entries_follow_each_other_and_empty_entries_are_skipped()
		{
			string first = @"{\rtf1\ansi First\par}", empty = @"{\rtf1\ansi }", second = @"{\rtf1\ansi\b Second\par}";

			// The RTF without text and the blank string are both skipped, leaving First followed
			// by Second.
			string merged = FormattedTextConverter.MergeRtfContent(new[] { first, empty, "  ", second }, true, true);

			Assert.Equal("First\r\nSecond", FormattedTextConverter.ConvertRtfToPlainText(merged));
			// With only one entry left after skipping, that same string instance is returned.
			Assert.Same(first, FormattedTextConverter.MergeRtfContent(new[] { first, empty }, true, true));
		}

		[Fact]
		public void Content_between_bookmarks_is_replaced_and_removed_bookmarks_leave_the_text()
		{
			const string original = "<p>Intro <a name=\"Start\"></a>old<a name=\"End\"></a> tail</p>";

			// Bookmark names match without regard to case, and the text between them is replaced
			// by new.
			string merged = FormattedTextConverter.MergeHtmlContentBetweenBookmarks(original, "start", "end", "new", FormattedTextConverter.FormattingOptions.KeepSourceFormatting, null);
			string withoutBookmarks = FormattedTextConverter.HtmlContentRemoveBookmarks(merged, new[] { "START" }, null);

			Assert.Equal("Intro new tail", FormattedTextConverter.ConvertHtmlToPlainText(merged));
			// Only the named bookmark is removed, and the surrounding text stays as it was.
			Assert.Contains("name=\"end\"", withoutBookmarks);
			Assert.DoesNotContain("name=\"start\"", withoutBookmarks);
			Assert.Equal("Intro new tail", FormattedTextConverter.ConvertHtmlToPlainText(withoutBookmarks));
		}

		[Fact]
		public void Java_script_spanning_several_lines_is_removed()
		{
			const string html = "<p>Text</p><script type=\"text/javascript\">\r\nvar a = 1;\r\nalert(a);\r\n</script><p>End</p>";

			Assert.Equal("<p>Text</p><p>End</p>", FormattedTextConverter.DeleteJavaScript(html));
		}
	}
}
