using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// Finds the project of a construction project's external id: by the mapping rows the gateway
	/// writes for its import format (terpConstructionProjectImport), else by the project code the
	/// gateway gives (prefix + external id). An unknown id is registered with id 0, so a second
	/// project with the same id in one run resolves to "already queued".
	/// </summary>
	public class ConstructionProjectResolver : KeyFieldTableResolver
	{
		private readonly int m_FormatType;
		private readonly string m_ProjectCodePrefix;

		public ConstructionProjectResolver(Portal p, int formatType, string projectCodePrefix)
			: base(p, new[] { "ConstructionProjectImport_ExternalKey", "Project_Code" })
		{
			m_FormatType = formatType;
			m_ProjectCodePrefix = projectCodePrefix;
		}

		public override void Initialize()
		{
			Initialize("terpProjects LEFT JOIN terpConstructionProjectImport ON ConstructionProjectImport_Project_ID = Project_ID" +
				" AND ConstructionProjectImport_Source = @1", "Project_ID", null, m_FormatType);
		}

		public ItemUniqueId ResolveID(string externalKey)
		{
			ItemUniqueId result = ResolveID(new[] { externalKey });
			if (result == null)
			{
				int row = m_ExistingItemsTable.GetRowIndex(m_ProjectCodePrefix + externalKey, "Project_Code");
				if (row >= 0)
				{
					return CreateItemUniqueIdFromRow(row);
				}

				// Added as a row with id 0 (not through RegisterItem, which matches all key fields).
				m_ExistingItemsTable.Rows.Add(1);
				m_ExistingItemsTable.SetValue(m_ExistingItemsTable.RowCount - 1, m_Fields[0], externalKey);
			}

			return result;
		}
	}
}
