using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// The partners (account, contact, partner type) of one project: the rows stored for it
	/// (terpProjectsAccounts) and those registered by the import, from which the gateway creates
	/// or checks the project partner items.
	/// </summary>
	public class ProjectAccountResolver
	{
		/// <summary>One partner of the project; Id 0 for a partner that the import adds.</summary>
		public class ProjectAccount
		{
			public long Id;
			/// <summary>The account id as text ("0" for an account created by this import).</summary>
			public string AccountKey;
			public string ExternalKey;
			/// <summary>The account's id, or a ResolveID for an account created in this script.</summary>
			public object AccountID;
			/// <summary>The contact's id, or a ResolveID for a contact created in this script.</summary>
			public object ContactID;
			public string AccountTypeCode;
			public string AccountTypeName;
		}

		private readonly Portal m_Portal;
		private readonly List<ProjectAccount> m_Accounts = new List<ProjectAccount>();

		/// <param name="relationsGuid">the project account relations the gateway names; the partner rows are read here</param>
		public ProjectAccountResolver(Portal p, string relationsGuid)
		{
			m_Portal = p;
		}

		/// <summary>Loads the partners stored for the project (none for a new project, id 0).</summary>
		public void Initialize(long projectId)
		{
			m_Accounts.Clear();
			if (projectId == 0)
			{
				return;
			}

			Table t;
			using (DBScript dbs = m_Portal.CreateDBScript())
			{
				dbs.AutomaticCacheUpdate = false;
				dbs.AddSelect("partners", "SELECT ProjectAccount_ID, ProjectAccount_Account_ID, ProjectAccount_AccountContact_ID, Dimension_Code " +
					"FROM terpProjectsAccounts LEFT JOIN terpDimensions ON Dimension_ID = ProjectAccount_Type_Dimension_ID WHERE ProjectAccount_Project_ID = @1", projectId);
				t = dbs.Execute().GetTable("partners");
			}
			for (int i = 0; i < t.RowCount; i++)
			{
				// A row with no contact reads as null or 0.
				object contact = t.GetValue(i, 2);
				long contactId = contact == null || contact is DBNull ? 0 : Convert.ToInt64(contact);
				m_Accounts.Add(new ProjectAccount
				{
					Id = Convert.ToInt64(t.GetValue(i, 0)),
					AccountKey = Convert.ToString(t.GetValue(i, 1)),
					AccountID = Convert.ToInt64(t.GetValue(i, 1)),
					ContactID = contactId == 0 ? null : (object)contactId,
					AccountTypeCode = Convert.ToString(t.GetValue(i, 3))
				});
			}
		}

		/// <summary>
		/// The partner of the account in the role; an account created by this import ("0") is
		/// known by its external key.
		/// </summary>
		public ItemUniqueId ResolveID(string accountKey, string externalKey, string typeCode)
		{
			ProjectAccount account = Find(accountKey, externalKey, typeCode);
			return account == null ? null : new ItemUniqueId(account.Id);
		}

		public void RegisterItem(long id, string accountKey, string externalKey, string typeCode, string typeName, string accountGuid)
		{
			object accountId = null;
			if (accountKey != "0")
			{
				accountId = Convert.ToInt64(accountKey);
			}
			else if (!string.IsNullOrEmpty(accountGuid))
			{
				accountId = new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(accountGuid), true);
			}

			m_Accounts.Add(new ProjectAccount { Id = id, AccountKey = accountKey, ExternalKey = externalKey, AccountID = accountId, AccountTypeCode = typeCode, AccountTypeName = typeName });
		}

		/// <summary>Names the contact of the account's partner row in the role (its first row with no contact when no role is given).</summary>
		public void RegisterContact(long accountId, string externalKey, string typeCode, long contactId, string contactGuid)
		{
			ProjectAccount account = string.IsNullOrEmpty(typeCode)
				? m_Accounts.FirstOrDefault(a => Matches(a, accountId.ToString(), externalKey) && a.ContactID == null)
				: Find(accountId.ToString(), externalKey, typeCode);
			if (account != null && account.ContactID == null)
			{
				account.ContactID = contactId != 0 ? (object)contactId : new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(contactGuid), true);
			}
		}

		public IEnumerable<ProjectAccount> GetProjectAccounts()
		{
			return m_Accounts;
		}

		private ProjectAccount Find(string accountKey, string externalKey, string typeCode)
		{
			return m_Accounts.FirstOrDefault(a => Matches(a, accountKey, externalKey) && string.Equals(a.AccountTypeCode, typeCode, StringComparison.OrdinalIgnoreCase));
		}

		private static bool Matches(ProjectAccount a, string accountKey, string externalKey)
		{
			return accountKey != "0" ? a.AccountKey == accountKey : a.AccountKey == "0" && a.ExternalKey == externalKey;
		}
	}
}
