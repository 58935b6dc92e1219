// Stand-in for DevExpress (no registry serves it): the ids of the rich edit control's texts.
namespace DevExpress.XtraRichEdit.Localization
{
	public enum XtraRichEditStringId
	{
		None
	}
}
