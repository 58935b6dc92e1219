/*
 * Sits in front of another IUserSettingsStorage, keeping each business object's settings
 * collection in memory and queuing deletions and writes instead of passing them on at once. Read
 * loads from the inner storage on first access and then serves the cached instance. Write merges
 * changes into that instance and marks the object changed, while Delete drops it from the cache
 * and marks it deleted. Save pushes all queued deletes, then all queued writes, to the inner
 * storage. It also runs by itself from Delete and Write once more than five minutes have passed
 * since the last save, and ReadAll calls it before reading.
 */
using Nortavex.Diagnostics.Extensions;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
	public class CacheSettingsStorage : IUserSettingsStorage
	{
		readonly IUserSettingsStorage innerStorage;
		/// <summary>
		/// Cached collections per business object; lookups rely on UserSettingsBusinessObject
		/// equality, so two instances with the same guid and flag share one entry.
		/// </summary>
		Dictionary<UserSettingsBusinessObject, SettingsCollection> settings;
		private List<UserSettingsBusinessObject> deletedItems;
		private List<UserSettingsBusinessObject> changedItems;
		DateTime lastSaved;
		private const int SaveIntervalMinutes = 5;
		private static readonly TraceSource ts = new TraceSource("Portal.UserSettings");

		public CacheSettingsStorage(IUserSettingsStorage storage)
		{
			innerStorage = storage;
			settings = new Dictionary<UserSettingsBusinessObject, SettingsCollection>();
			deletedItems = new List<UserSettingsBusinessObject>();
			changedItems = new List<UserSettingsBusinessObject>();
			lastSaved = DateTime.Now;
		}

		public void Save()
		{
			try
			{
				// Deletes go first so that an object deleted and then written again within one
				// interval ends up with the new values in the inner storage.
				foreach (var item in deletedItems)
				{
					innerStorage.Delete(item);
				}

				foreach (var item in changedItems)
				{
					innerStorage.Write(settings[item], item);
				}

				// The queues are cleared only after every call succeeded; after a failure both are
				// kept and sent again in full on the next save, while lastSaved still moves on, so
				// that retry waits another interval.
				deletedItems = new List<UserSettingsBusinessObject>();
				changedItems = new List<UserSettingsBusinessObject>();
			}
			catch (Exception e)
			{
				ts.Error(e, "Failed to save user settings from user settings cache");
			}

			lastSaved = DateTime.Now;
		}

		public void Delete(UserSettingsBusinessObject settingsBusinessObject)
		{
			if (settings.ContainsKey(settingsBusinessObject))
			{
				settings.Remove(settingsBusinessObject);
			}
			if (!deletedItems.Contains(settingsBusinessObject))
			{
				deletedItems.Add(settingsBusinessObject);
			}
			if (changedItems.Contains(settingsBusinessObject))
			{
				changedItems.Remove(settingsBusinessObject);
			}

			SaveIfTimerExpired();
		}

		public SettingsCollection Read(UserSettingsBusinessObject settingsBusinessObject)
		{
			if (!settings.ContainsKey(settingsBusinessObject))
			{
				if (deletedItems.Contains(settingsBusinessObject))
				{
					// An object queued for deletion reads as empty without touching the inner
					// storage, and this empty collection is not cached.
					return new SettingsCollection();
				}

				settings.Add(settingsBusinessObject, innerStorage.Read(settingsBusinessObject));
			}

			return settings[settingsBusinessObject];
		}

		public IEnumerable<(UserSettingsBusinessObject SettingsBusinessObject, SettingsCollection SettingsCollection)> ReadAll()
		{
			Save();
			return innerStorage.ReadAll();
		}

		public void Write(SettingsCollection settingsCollection, UserSettingsBusinessObject settingsBusinessObject)
		{

			var changes = settingsCollection.ChangedItems.ToList();

			if (settings.ContainsKey(settingsBusinessObject) && !changes.Any())
			{
				return;
			}

			if (!changedItems.Contains(settingsBusinessObject))
			{
				changedItems.Add(settingsBusinessObject);
			}

			if (settings.ContainsKey(settingsBusinessObject))
			{
				var currentValues = settings[settingsBusinessObject];

				foreach (var change in changes)
				{
					currentValues.SetValue(change.Key, change.Value);
				}
			}
			else
			{
				// When the object is not cached yet, the caller's collection instance itself
				// becomes the cached value instead of a copy.
				settings.Add(settingsBusinessObject, settingsCollection);
			}

			SaveIfTimerExpired();
		}


		public void DeleteAll()
		{
			innerStorage.DeleteAll();
			deletedItems = new List<UserSettingsBusinessObject>();
			changedItems = new List<UserSettingsBusinessObject>();
			settings = new Dictionary<UserSettingsBusinessObject, SettingsCollection>();
		}

		public void ReplaceAll(IUserSettingsStorage sourceStorage)
		{
			// The inner storage writes only changed items, so it replaces its entries itself; the
			// cached values and queued changes are dropped, and later reads load the new values.
			deletedItems = new List<UserSettingsBusinessObject>();
			changedItems = new List<UserSettingsBusinessObject>();
			settings = new Dictionary<UserSettingsBusinessObject, SettingsCollection>();
			innerStorage.ReplaceAll(sourceStorage);
		}

		private void SaveIfTimerExpired()
		{
			// Strictly more than five minutes: 5.5 minutes after the last save a save runs, at
			// exactly 5 it does not.
			if ((DateTime.Now - lastSaved).TotalMinutes > SaveIntervalMinutes)
			{
				Save();
			}
		}
	}
}
