/*
 * Shared write path for the database-backed storages: subclasses supply the SQL for deleting all
 * rows and for storing one key, and this class wraps those in a DB script that begins a
 * transaction and commits on Execute. Write sends only changed items, ReplaceAll clears the
 * subclass's scope and copies every item of another storage, and ToSettingsCollection builds the
 * collections that reads return.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
	public abstract class DatabaseSettingsStorageBase
	{
		public const int MaxKeyLength = 200;

		protected static readonly TraceSource ts = new TraceSource("Portal.UserSettings");
		protected readonly Portal portal;

		protected abstract void DeleteAllToDBScript(DBScript dbs);

		protected abstract void WriteValueToDBScript(DBScript dbs, string key, byte[] value, UserSettingsBusinessObject settingsBusinessObject);

		public DatabaseSettingsStorageBase(Portal portal)
		{
			this.portal = portal;
		}

		public void Write(SettingsCollection settingsCollection, UserSettingsBusinessObject settingsBusinessObject)
		{
			var changes = settingsCollection.ChangedItems.ToList();

			// With nothing changed no script is created and the database is not touched.
			if (!changes.Any())
			{
				return;
			}

			using (var dbs = portal.CreateDBScript())
			{
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();

				foreach (var change in changes)
				{
					WriteValueToDBScript(dbs, change.Key, change.Value, settingsBusinessObject);
				}

				dbs.Execute();
			}
		}

		public void DeleteAll()
		{
			using (var dbs = portal.CreateDBScript())
			{
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();
				DeleteAllToDBScript(dbs);
				dbs.Execute();
			}
		}

		public void ReplaceAll(IUserSettingsStorage sourceStorage)
		{
			using (var dbs = portal.CreateDBScript())
			{
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();

				DeleteAllToDBScript(dbs);

				foreach (var settings in sourceStorage.ReadAll())
				{
					// Items rather than ChangedItems: every value of the source is copied, since
					// the delete queued above removes all existing rows first.
					foreach (var value in settings.SettingsCollection.Items)
					{
						WriteValueToDBScript(dbs, value.Key, value.Value, settings.SettingsBusinessObject);
					}
				}

				dbs.Execute();
			}
		}


		protected static bool IsKeyValid(string key)
		{
			// A 201-character key is skipped with a warning while a 200-character key is accepted;
			// callers just leave that key out and go on with the rest.
			if (key.Length > MaxKeyLength)
			{
				ts.Warning($"The key {key} cannot be stored in the database. Max length {MaxKeyLength} exceeded");
				return false;
			}
			return true;
		}

		protected SettingsCollection ToSettingsCollection(IEnumerable<(string Key, byte[] Value)> values)
		{
			// Keys compare case-insensitively, so two keys that differ only in case within one
			// object make ToDictionary throw.
			return new SettingsCollection(values.ToDictionary(x => x.Key, x => x.Value, StringComparer.OrdinalIgnoreCase));
		}
	}
}
