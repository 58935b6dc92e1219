// Stand-in for DevExpress (no registry serves it): the languages of a text run.
using System.Globalization;

namespace DevExpress.XtraRichEdit.Model
{
	public struct LangInfo
	{
		public LangInfo(CultureInfo latin, CultureInfo bidi, CultureInfo eastAsia)
		{
			Latin = latin;
			Bidi = bidi;
			EastAsia = eastAsia;
		}

		public CultureInfo Latin { get; }
		public CultureInfo Bidi { get; }
		public CultureInfo EastAsia { get; }
	}
}
