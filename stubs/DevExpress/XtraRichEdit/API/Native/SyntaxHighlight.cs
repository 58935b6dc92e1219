// Stand-in for DevExpress (no registry serves it): a highlighted piece of a document's text.
using System.Drawing;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class SyntaxHighlightProperties
	{
		public Color? ForeColor { get; set; }
		public Color? BackColor { get; set; }
	}

	public class SyntaxHighlightToken
	{
		public SyntaxHighlightToken(int start, int length, SyntaxHighlightProperties properties)
		{
			Start = start;
			Length = length;
			Properties = properties;
		}

		public int Start { get; }
		public int Length { get; }
		public int End => Start + Length;
		public SyntaxHighlightProperties Properties { get; }
	}
}
