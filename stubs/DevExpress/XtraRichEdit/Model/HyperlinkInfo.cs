// Stand-in for DevExpress (no registry serves it): the hyperlink a tooltip is shown for.
namespace DevExpress.XtraRichEdit.Model
{
	public class HyperlinkInfo
	{
		public HyperlinkInfo(string navigateUri, string anchor, string toolTip, string target)
		{
			NavigateUri = navigateUri;
			Anchor = anchor;
			ToolTip = toolTip;
			Target = target;
		}

		public string NavigateUri { get; }
		public string Anchor { get; }
		public string ToolTip { get; }
		public string Target { get; }
	}
}
