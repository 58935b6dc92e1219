using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// Finds the account of a construction project partner's external key: the accounts mapped to
	/// keys of one import format (terpConstructionProjectAccountImport), with the account fields
	/// the gateway registers beside the key.
	/// </summary>
	public class ConstructionProjectAccountResolver : KeyFieldTableResolver
	{
		private readonly string m_IdField;
		private readonly int m_FormatType;

		/// <param name="relationsGuid">the project account relations the gateway names; the mapping rows are read here</param>
		public ConstructionProjectAccountResolver(Portal p, string idField, IEnumerable<string> fields, string relationsGuid, int formatType)
			: base(p, new[] { "ConstructionProjectAccountImport_ExternalKey" }.Concat(fields))
		{
			m_IdField = idField;
			m_FormatType = formatType;
		}

		public override void Initialize()
		{
			Initialize("terpConstructionProjectAccountImport JOIN terpAccounts ON " + m_IdField + " = ConstructionProjectAccountImport_Account_ID",
				m_IdField, "ConstructionProjectAccountImport_Source = @1", m_FormatType);
		}

		public ItemUniqueId ResolveID(string externalKey)
		{
			return string.IsNullOrEmpty(externalKey) ? null : ResolveID(new[] { externalKey });
		}

		public bool RegisterItem(long id, string externalKey, string lastName, string street, string houseNumber, string postalCode, string city, string phone)
		{
			return RegisterItem(id, new[] { externalKey, lastName, street, houseNumber, postalCode, city, phone });
		}
	}
}
