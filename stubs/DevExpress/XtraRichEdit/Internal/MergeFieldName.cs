// Stand-in for DevExpress (no registry serves it): reads the column name out of a MERGEFIELD code
// (" MERGEFIELD Name \* MERGEFORMAT " or " MERGEFIELD "Name with spaces" ").
namespace DevExpress.XtraRichEdit.Internal
{
	internal static class MergeFieldName
	{
		public static string Parse(string code)
		{
			if (code == null)
				return null;
			string trimmed = code.Trim();
			if (!trimmed.StartsWith("MERGEFIELD", System.StringComparison.OrdinalIgnoreCase))
				return null;
			string rest = trimmed.Substring(10).TrimStart();
			if (rest.Length == 0)
				return null;
			if (rest[0] == '"')
			{
				int end = rest.IndexOf('"', 1);
				return end < 0 ? rest.Substring(1) : rest.Substring(1, end - 1);
			}
			int space = rest.IndexOfAny(new[] { ' ', '\t' });
			return space < 0 ? rest : rest.Substring(0, space);
		}
	}
}
