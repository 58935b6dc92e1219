/*
 * Stores the defaults shared by all users in tbw2DefaultUserSettings, keyed by business object
 * guid, browse-layout flag and key, with no user column. It mirrors the per-user storage: Read and
 * ReadAll map rows to settings collections through the base class, Delete removes one object's
 * rows, and the two script hooks give the base class its SQL. Because nothing is scoped to a user,
 * a delete or DeleteAll here affects every user who falls back to these defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
	public class DefaultSettingsStorage : DatabaseSettingsStorageBase, IUserSettingsStorage
	{
		public DefaultSettingsStorage(Portal portal) : base(portal)
		{
		}

		public void Delete(UserSettingsBusinessObject settingsBusinessObject)
		{
			using (var dbs = portal.CreateDBScript())
			{
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();
				// Removes all keys of the object for the given flag only; the same guid under the
				// other flag value keeps its rows.
				dbs.AddSQL(@"DELETE FROM tbw2DefaultUserSettings WITH (ROWLOCK)
WHERE DefaultUserSetting_BusinessObject_Guid = @1
AND DefaultUserSetting_BrowseLayout = @2", settingsBusinessObject.BusinessObjectGuid, settingsBusinessObject.IsBrowseLayout);
				dbs.Execute();
			}
		}

		public SettingsCollection Read(UserSettingsBusinessObject settingsBusinessObject)
		{
			var sql = $@"SELECT DefaultUserSetting_Key, DefaultUserSetting_Data
FROM tbw2DefaultUserSettings
WHERE DefaultUserSetting_BusinessObject_Guid = {BW2GlobalModule.CDBStr(settingsBusinessObject.BusinessObjectGuid)}
AND DefaultUserSetting_BrowseLayout = {(settingsBusinessObject.IsBrowseLayout ? 1 : 0)}";
			var tableRows = DataTableProviderHelper.GetTableRows(portal.GetTable(sql));
			var values = tableRows.Select(row => (Convert.ToString(row["DefaultUserSetting_Key"]), (byte[])row["DefaultUserSetting_Data"])).ToList();

			return ToSettingsCollection(values);
		}

		public IEnumerable<(UserSettingsBusinessObject SettingsBusinessObject, SettingsCollection SettingsCollection)> ReadAll()
		{
			var sql = @"SELECT DefaultUserSetting_Key, DefaultUserSetting_Data
, DefaultUserSetting_BusinessObject_Guid, DefaultUserSetting_BrowseLayout
FROM tbw2DefaultUserSettings";
			var tableRows = DataTableProviderHelper.GetTableRows(portal.GetTable(sql));

			// Rows are grouped into one collection per guid and flag pair, using
			// UserSettingsBusinessObject equality.
			return tableRows.Select(row => new
			{
				SettingsBusinessObject = new UserSettingsBusinessObject(Convert.ToString(row["DefaultUserSetting_BusinessObject_Guid"]), Convert.ToBoolean(row["DefaultUserSetting_BrowseLayout"])),
				Key = Convert.ToString(row["DefaultUserSetting_Key"]),
				Value = (byte[])row["DefaultUserSetting_Data"]
			})
			.ToLookup(x => x.SettingsBusinessObject, x => (x.Key, x.Value))
			.Select(x => (x.Key, ToSettingsCollection(x)))
			.ToList();
		}

		protected override void DeleteAllToDBScript(DBScript dbs)
		{
			// Clears the whole table, since defaults have no owner column; ReplaceAll relies on
			// this before copying the source in.
			dbs.AddSQL("DELETE FROM tbw2DefaultUserSettings WITH (ROWLOCK)");
		}

		protected override void WriteValueToDBScript(DBScript dbs, string key, byte[] value, UserSettingsBusinessObject settingsBusinessObject)
		{
			if(!IsKeyValid(key))
			{
				return;
			}

			// The insert runs only when the update matched no row, so rewriting a key replaces its
			// value rather than adding another row.
			dbs.AddSQL(@"UPDATE [dbo].[tbw2DefaultUserSettings] 
SET [DefaultUserSetting_Data] = @1
WHERE [DefaultUserSetting_BusinessObject_Guid] = @2 AND [DefaultUserSetting_Key] = @3 AND [DefaultUserSetting_BrowseLayout] = @4
IF @@ROWCOUNT = 0
INSERT INTO [dbo].[tbw2DefaultUserSettings] 
([DefaultUserSetting_Data], [DefaultUserSetting_BusinessObject_Guid], [DefaultUserSetting_Key], [DefaultUserSetting_BrowseLayout]) 
VALUES (@1, @2, @3, @4)", value, settingsBusinessObject.BusinessObjectGuid, key, settingsBusinessObject.IsBrowseLayout);
		}
	}
}
