// Stand-in for DevExpress (no registry serves it): the clipboard formats of the rich edit control
// and the CF_HTML clipboard format (a header with byte offsets in front of the HTML).
using System;
using System.Text;
using System.Windows.Forms;

namespace DevExpress.Office.Utils
{
	public static class OfficeDataFormats
	{
		public static readonly string Rtf = DataFormats.Rtf;
		public static readonly string UnicodeText = DataFormats.UnicodeText;
		public static readonly string Html = DataFormats.Html;
	}

	public static class ClipboardFormatHtmlHelper
	{
		private const string Header = "Version:0.9\r\nStartHTML:{0:D10}\r\nEndHTML:{1:D10}\r\nStartFragment:{2:D10}\r\nEndFragment:{3:D10}\r\n";
		private const string StartMarker = "<!--StartFragment-->", EndMarker = "<!--EndFragment-->";

		/// <summary>The HTML in the CF_HTML format, its body as the fragment.</summary>
		public static string GetHtmlClipboardFormat(string html)
		{
			int bodyOpen = html.IndexOf("<body", StringComparison.OrdinalIgnoreCase);
			int bodyStart = bodyOpen < 0 ? 0 : html.IndexOf('>', bodyOpen) + 1;
			int bodyEnd = html.LastIndexOf("</body", StringComparison.OrdinalIgnoreCase);
			if (bodyEnd < bodyStart) bodyEnd = html.Length;
			string marked = html.Substring(0, bodyStart) + StartMarker + html.Substring(bodyStart, bodyEnd - bodyStart) + EndMarker + html.Substring(bodyEnd);
			int headerLength = string.Format(Header, 0, 0, 0, 0).Length;
			var utf8 = Encoding.UTF8;
			int startHtml = headerLength;
			int startFragment = startHtml + utf8.GetByteCount(marked.Substring(0, marked.IndexOf(StartMarker, StringComparison.Ordinal) + StartMarker.Length));
			int endFragment = startHtml + utf8.GetByteCount(marked.Substring(0, marked.IndexOf(EndMarker, StringComparison.Ordinal)));
			int endHtml = startHtml + utf8.GetByteCount(marked);
			return string.Format(Header, startHtml, endHtml, startFragment, endFragment) + marked;
		}

		/// <summary>The HTML of CF_HTML clipboard data (the data itself when it has no header).</summary>
		public static string GetHtml(string clipboardData)
		{
			int start = clipboardData.IndexOf('<');
			return start < 0 ? clipboardData : clipboardData.Substring(start);
		}
	}
}
