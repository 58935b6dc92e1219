// Stand-in for DevExpress (no registry serves it): options of a Snap mail merge.
namespace DevExpress.Snap.Core.Options
{
	public class SnapMailMergeExportOptions
	{
		internal SnapMailMergeExportOptions()
		{
		}

		/// <summary>Whether the merged document takes the template's style sheet.</summary>
		public bool CopyTemplateStyles { get; set; }

		/// <summary>The name under which the data source was added to the template's DataSources.</summary>
		public string DataSourceName { get; set; }
	}
}
