// Stand-in for DevExpress (no registry serves it): font styles of the drawing layer (this
// namespace is imported by the parts; its members are added as callers need them).
using System;

namespace DevExpress.Drawing
{
	[Flags]
	public enum DXFontStyle
	{
		Regular = 0,
		Bold = 1,
		Italic = 2,
		Underline = 4,
		Strikeout = 8
	}
}
