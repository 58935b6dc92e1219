// Stand-in for DevExpress (no registry serves it): services of the rich text engine (this
// namespace is imported by the parts; its members are added as callers need them).
namespace DevExpress.XtraRichEdit.Services
{
	public interface IMailMergeDataService
	{
	}
}
