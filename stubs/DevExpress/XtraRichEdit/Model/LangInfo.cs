// Stand-in for DevExpress (no registry serves it): the languages of a text run.

namespace DevExpress.XtraRichEdit.Model
{
	public struct LangInfo
	{
	}
}
