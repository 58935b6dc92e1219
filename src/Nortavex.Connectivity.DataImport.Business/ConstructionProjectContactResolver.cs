using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// Finds the contact of one account by a construction project contact's external key: the
	/// contacts mapped to keys of one import format (terpConstructionProjectContactImport).
	/// </summary>
	public class ConstructionProjectContactResolver : KeyFieldTableResolver
	{
		private readonly string m_IdField;
		private readonly int m_FormatType;
		private long m_AccountId;

		/// <param name="relationsGuid">the project contact relations the gateway names; the mapping rows are read here</param>
		public ConstructionProjectContactResolver(Portal p, string idField, IEnumerable<string> fields, string relationsGuid, int formatType)
			: base(p, new[] { "ConstructionProjectContactImport_ExternalKey", "AccountContact_Account_ID" }.Concat(fields))
		{
			m_IdField = idField;
			m_FormatType = formatType;
		}

		public void SetAccountID(long accountId)
		{
			m_AccountId = accountId;
		}

		public override void Initialize()
		{
			Initialize("terpConstructionProjectContactImport JOIN terpAccountsContacts ON " + m_IdField + " = ConstructionProjectContactImport_AccountContact_ID",
				m_IdField, "ConstructionProjectContactImport_Source = @1 AND AccountContact_Account_ID = @2", m_FormatType, m_AccountId);
		}

		public ItemUniqueId ResolveID(string externalKey)
		{
			return ResolveID(new[] { externalKey });
		}

		public bool RegisterItem(ItemUniqueId id, string externalKey, string accountId, string lastName, string firstName)
		{
			return RegisterItem(id, new[] { externalKey, accountId, lastName, firstName });
		}
	}
}
