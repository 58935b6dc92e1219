// Stand-in for DevExpress (no registry serves it): kinds of RTF source pieces.
namespace DevExpress.XtraRichEdit.Internal
{
	internal enum RtfNodeKind
	{
		Group,
		ControlWord,
		ControlSymbol,
		Text,
		Newline
	}
}
