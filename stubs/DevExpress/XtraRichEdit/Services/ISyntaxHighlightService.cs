// Stand-in for DevExpress (no registry serves it): colours the text of a rich edit control; the
// control runs it after each change of its text.
namespace DevExpress.XtraRichEdit.Services
{
	public interface ISyntaxHighlightService
	{
		void Execute();
		void ForceExecute();
	}
}
