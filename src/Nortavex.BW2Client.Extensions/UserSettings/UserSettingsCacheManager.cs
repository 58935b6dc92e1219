/*
 * Keeps a single cached storage for the setting type last requested and hands out a new
 * UserSettingsBase over it on each GetSetting call, so all settings objects of that type share one
 * cache. Requesting a different type saves and drops the old cache first, and Flush saves it on
 * demand. An application item event carrying ResetUserSettings for the current user wipes that
 * user's stored database settings. Dispose removes the event subscription.
 */
using System;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions.UserSettings.Storage;

namespace Nortavex.BW2Client.Extensions.UserSettings
{
	public class UserSettingsCacheManager : IUserSettingsCacheManager, IDisposable
	{
		readonly Portal portal;
		UserSettingType currentType;
		CacheSettingsStorage currentStorage;
		IUserSettingsStorage currentDefaultStorage;

		public UserSettingsCacheManager(Portal portal)
		{
			this.portal = portal;
			this.portal.Application.ItemEventUpdated += OnItemEvent;
		}

		private void OnItemEvent(ItemEventArgs e)
		{
			long userId = 0;
			if (e.TryGetValueAsInt64("ResetUserSettings", ref userId))
			{
				if (userId == portal.User.ID && currentType == UserSettingType.DatabaseUserSettings)
				{
					ResetToDefaultSettings();
				}
			}
		}

		public void Flush()
		{
			if (currentStorage != null)
			{
				currentStorage.Save();
			}
		}

		public IUserSetting GetSetting(UserSettingType type)
		{
			if (currentStorage != null && currentType != type)
			{
				// Pending changes of the previous type are saved before its cache is dropped,
				// otherwise they would be lost.
				currentStorage.Save();
				currentStorage = null;
			}

			if (currentStorage == null)
			{
				switch (type)
				{
					case UserSettingType.DatabaseUserSettings:
						currentStorage = new CacheSettingsStorage(new DatabaseSettingsStorage(portal));
						currentDefaultStorage = new DefaultSettingsStorage(portal);
						break;
					case UserSettingType.LocalUserSettings:
						currentStorage = new CacheSettingsStorage(new FileSystemSettingsStorage(portal));
						currentDefaultStorage = new DefaultSettingsStorage(portal);
						break;
					case UserSettingType.DefaultUserSettings:
						currentStorage = new CacheSettingsStorage(new DefaultSettingsStorage(portal));
						currentDefaultStorage = null;
						break;
				}

				currentType = type;
			}

			return new UserSettingsBase(portal, currentStorage, currentDefaultStorage);
		}

		public void ResetToDefaultSettings()
		{
			// Skipped when no defaults storage exists, as for DefaultUserSettings, so this method
			// never wipes the shared defaults; afterwards reads find nothing stored and fall back
			// to the defaults.
			if (currentStorage != null && currentDefaultStorage != null)
			{
				currentStorage.DeleteAll();
			}
		}

		public void Dispose()
		{
			this.portal.Application.ItemEventUpdated -= OnItemEvent;
		}
	}
}
