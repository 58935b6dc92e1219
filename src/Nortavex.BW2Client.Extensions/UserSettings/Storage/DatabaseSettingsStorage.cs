/*
 * Stores settings per user in tbw2UserSettings, where a row is identified by the portal's current
 * user ID, the business object guid, the browse-layout flag and the key, and holds the value as
 * bytes. Read and ReadAll query the table and turn rows into settings collections through the base
 * class, and Delete removes one object's rows for the current user. The base class drives writes
 * and bulk operations through the two overridden script hooks, which add the user-scoped SQL.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;

using OblaTec.BW2Global;
using System.Linq;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
	public class DatabaseSettingsStorage : DatabaseSettingsStorageBase, IUserSettingsStorage
	{
		public DatabaseSettingsStorage(Portal portal) : base(portal)
		{
		}

		public void Delete(UserSettingsBusinessObject settingsBusinessObject)
		{
			using (var dbs = portal.CreateTransactionalDBScript())
			{
				dbs.AddSQL(@"DELETE FROM tbw2UserSettings WITH (ROWLOCK)
WHERE UserSetting_User_ID = @1
AND UserSetting_BusinessObject_Guid = @2
AND UserSetting_BrowseLayout = @3", portal.User.ID, settingsBusinessObject.BusinessObjectGuid, settingsBusinessObject.IsBrowseLayout);
				dbs.Execute();
			}
		}

		public SettingsCollection Read(UserSettingsBusinessObject settingsBusinessObject)
		{
			// The flag goes into the query text as 1 or 0 and the guid goes through CDBStr, so
			// only rows of this exact object and layout kind come back.
			var sql = $@"SELECT UserSetting_Key, UserSetting_Data
FROM tbw2UserSettings
WHERE UserSetting_User_ID = {portal.User.ID}
AND UserSetting_BusinessObject_Guid = {BW2GlobalModule.CDBStr(settingsBusinessObject.BusinessObjectGuid)}
AND UserSetting_BrowseLayout = {(settingsBusinessObject.IsBrowseLayout ? 1 : 0)}";
			var tableRows = DataTableProviderHelper.GetTableRows(portal.GetTable(sql));
			// Each UserSetting_Data value is cast straight to byte[], so a row whose data is not a
			// byte array makes this cast throw.
			var values = tableRows.Select(row => (Convert.ToString(row["UserSetting_Key"]), (byte[])row["UserSetting_Data"])).ToList();

			return ToSettingsCollection(values);
		}

		public IEnumerable<(UserSettingsBusinessObject SettingsBusinessObject, SettingsCollection SettingsCollection)> ReadAll()
		{
			var sql = $@"SELECT UserSetting_Key, UserSetting_Data
, UserSetting_BusinessObject_Guid, UserSetting_BrowseLayout
FROM tbw2UserSettings
WHERE UserSetting_User_ID = {portal.User.ID}";
			var tableRows = DataTableProviderHelper.GetTableRows(portal.GetTable(sql));

			return tableRows.Select(row => new
			{
				SettingsBusinessObject = new UserSettingsBusinessObject(Convert.ToString(row["UserSetting_BusinessObject_Guid"]), Convert.ToBoolean(row["UserSetting_BrowseLayout"])),
				Key = Convert.ToString(row["UserSetting_Key"]),
				Value = (byte[])row["UserSetting_Data"]
			})
			.ToLookup(x => x.SettingsBusinessObject, x => (x.Key, x.Value))
			.Select(x => (x.Key, ToSettingsCollection(x)))
			.ToList();
		}

		protected override void DeleteAllToDBScript(DBScript dbs)
		{
			dbs.AddSQL($@"DELETE FROM [dbo].[tbw2UserSettings] WHERE [UserSetting_User_ID] = {portal.User.ID}");
		}

		protected override void WriteValueToDBScript(DBScript dbs, string key, byte[] value, UserSettingsBusinessObject settingsBusinessObject)
		{
			if (!IsKeyValid(key))
			{
				return;
			}

			// Update first and insert only when no row matched, so writing an existing key
			// replaces its value instead of adding a second row.
			dbs.AddSQL(@"UPDATE [dbo].[tbw2UserSettings] 
SET [UserSetting_Data] = @1
WHERE [UserSetting_User_ID] = @2 AND [UserSetting_BusinessObject_Guid] = @3 AND [UserSetting_Key] = @4 AND [UserSetting_BrowseLayout] = @5
IF @@ROWCOUNT = 0
INSERT INTO [dbo].[tbw2UserSettings] 
([UserSetting_Data], [UserSetting_User_ID], [UserSetting_BusinessObject_Guid], [UserSetting_Key], [UserSetting_BrowseLayout]) 
VALUES (@1, @2, @3, @4, @5)", value, portal.User.ID, settingsBusinessObject.BusinessObjectGuid, key, settingsBusinessObject.IsBrowseLayout);
		}
	}
}
