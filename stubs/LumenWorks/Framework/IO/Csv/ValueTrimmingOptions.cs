// Stand-in for the LumenWorks CSV reader (no registry serves it): which values lose their
// surrounding spaces.
namespace LumenWorks.Framework.IO.Csv
{
	public enum ValueTrimmingOptions
	{
		None = 0
	}
}
