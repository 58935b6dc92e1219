// Stand-in for DevExpress (no registry serves it): what the commands see of a rich edit control.
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit
{
	public interface IRichEditControl
	{
		Document Document { get; }
		bool ReadOnly { get; }
	}
}
