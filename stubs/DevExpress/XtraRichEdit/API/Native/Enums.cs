// Stand-in for DevExpress (no registry serves it): the enumerations of the document API.
using System;

namespace DevExpress.XtraRichEdit.API.Native
{
	/// <summary>
	/// DevExpress's own UnderlineType has more members than these six.
	/// </summary>
	public enum UnderlineType { None, Single, Dotted, Dashed, Double, Wave }

	public enum StrikeoutType { None, Single, Double }

	public enum ParagraphAlignment { Left, Right, Center, Justify }

	public enum NumberingFormat { Decimal, Bullet, UpperRoman, LowerRoman, UpperLetter, LowerLetter, None }

	public enum NumberingType { MultiLevel, Simple, Bullet }

	public enum TableBorderLineStyle { None, Single, Double, Dotted, Dashed }

	public enum WidthType { None, Auto, FiftiethsOfPercent, Fixed }

	public enum AutoFitBehaviorType { AutoFitToContents, AutoFitToWindow, FixedColumnWidth }

	[Flags]
	public enum SearchOptions { None = 0, MatchCase = 1, WholeWord = 2 }

	public enum InsertOptions { KeepSourceFormatting, MatchDestinationFormatting, KeepTextOnly, UseDestinationStyles }
}
