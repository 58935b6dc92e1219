// Stand-in for DevExpress (no registry serves it): units of the document model (this namespace is
// imported by the parts; its members are added as callers need them).
namespace DevExpress.XtraRichEdit.Model
{
	public enum DocumentModelUnit
	{
		Document,
		Point
	}
}
