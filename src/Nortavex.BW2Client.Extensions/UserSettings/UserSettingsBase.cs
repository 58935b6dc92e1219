/*
 * Holds one business object's settings in memory for a caller: typed SetValue and Get calls go
 * straight to a SettingsCollection, and only Read, Write and RemoveSettings reach the storage. The
 * business object must be chosen with SetBusinessObjectGuid or SetBrowseBusinessObjectGuid before
 * Read, Write, Reset or RemoveSettings, since all of them pass it to a storage. Read falls back to
 * the defaults storage when the user has nothing stored, and Reset swaps in those defaults marked
 * as changed. Storage errors in Read and Write are logged, not thrown.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions.UserSettings.Storage;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.BW2Client.Extensions.UserSettings
{
	public class UserSettingsBase : IUserSetting
	{
		private bool suppressWrite;
		protected readonly Portal portal;

		protected readonly IUserSettingsStorage settingsStorage;
		/// <summary>
		/// May be null; then Read has no fallback and Reset only clears the current values.
		/// </summary>
		protected readonly IUserSettingsStorage defaultSettingsStorage;

		private static readonly TraceSource ts = new TraceSource("Portal.UserSettings");
		protected SettingsCollection settingsCollection;
		public UserSettingsBusinessObject UserSettingsBusinessObject { get; private set; }

		public event IUserSetting.OnResetEventHandler OnReset;

		public UserSettingsBase(Portal portal, IUserSettingsStorage settingsStorage, IUserSettingsStorage defaultSettingsStorage)
		{
			this.portal = portal;
			settingsCollection = new SettingsCollection();
			this.settingsStorage = settingsStorage;
			this.defaultSettingsStorage = defaultSettingsStorage;
		}

		public void SetBrowseBusinessObjectGuid(string BOGUID)
		{
			UserSettingsBusinessObject = new UserSettingsBusinessObject(BOGUID, true);
		}

		public void SetBusinessObjectGuid(string BOGUID)
		{
			UserSettingsBusinessObject = new UserSettingsBusinessObject(BOGUID, false);
		}

		public void SetValue(string key, byte[] value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, long value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, int value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, string value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, short value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, double value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, DateTime value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, byte value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, bool value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, char value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, float value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void SetValue(string key, OblaTec.BW2Browser.Tools.Table value)
		{
			settingsCollection.SetValue(key, value);
		}

		public void RemoveValue(string key)
		{
			settingsCollection.RemoveValue(key);
		}

		public void RemoveAllValues()
		{
			settingsCollection.Clear();
		}

		public void RemoveAllValuesByPrefix(string prefix)
		{
			settingsCollection.RemoveAllValuesByPrefix(prefix);
		}

		public void Reset()
		{
			if (defaultSettingsStorage != null)
			{
				// Replaces the current collection instance with the defaults instead of merging,
				// so values set earlier are gone; nothing is stored until Write is called.
				var defaultSettings = defaultSettingsStorage.Read(UserSettingsBusinessObject);
				defaultSettings.MarkAllChanged();
				settingsCollection = defaultSettings;
			}
			else
			{
				settingsCollection.Clear();
			}

			OnReset?.Invoke();
		}

		public byte[] GetBytes(string key)
		{
			return settingsCollection.GetBytes(key);
		}

		public long GetLong(string key)
		{
			return settingsCollection.GetLong(key);
		}

		public int GetIntegerOrDefault(string key, int defaultValue)
		{
			return settingsCollection.GetIntegerOrDefault(key, defaultValue);
		}

		public int GetInteger(string key)
		{
			return settingsCollection.GetInteger(key);
		}

		public string GetString(string key)
		{
			return settingsCollection.GetString(key);
		}

		public double GetDouble(string key)
		{
			return settingsCollection.GetDouble(key);
		}

		public DateTime GetDate(string key)
		{
			return settingsCollection.GetDate(key);
		}

		public bool GetBoolean(string key)
		{
			return settingsCollection.GetBoolean(key);
		}

		public float GetSingle(string key)
		{
			return settingsCollection.GetSingle(key);
		}

		public OblaTec.BW2Browser.Tools.Table GetTable(string key)
		{
			return settingsCollection.GetTable(key);
		}

		public bool KeyExists(string key)
		{
			return settingsCollection.KeyExists(key);
		}

		public void RemoveSettings()
		{
			Reset();
			// Reset runs first, so afterwards the in-memory values are the defaults, or empty,
			// while the stored entry for this object is deleted.
			settingsStorage.Delete(UserSettingsBusinessObject);
		}

		public void Write()
		{
			// Once SuppressWrite has been called, every later Write on this instance does nothing;
			// no shown member turns it back on.
			if (suppressWrite)
			{
				return;
			}

			try
			{
				settingsStorage.Write(settingsCollection, UserSettingsBusinessObject);
			}
			catch (Exception e)
			{
				ts.Error(e, $"Failed to save user settings for {UserSettingsBusinessObject}");
			}

		}

		public void Read()
		{
			SettingsCollection settings;
			try
			{
				settings = settingsStorage.Read(UserSettingsBusinessObject);

				// An empty result means the user has nothing stored, so the defaults are read and
				// marked changed; an exception in either read leaves an empty collection.
				if (settings.IsEmpty && defaultSettingsStorage != null)
				{
					settings = defaultSettingsStorage.Read(UserSettingsBusinessObject);
					settings.MarkAllChanged();
				}
			}
			catch (Exception e)
			{
				ts.Error(e, $"Failed to load user settings for {UserSettingsBusinessObject}");
				settings = new SettingsCollection();
			}

			// Builds a fresh collection from the items rather than keeping the instance the
			// storage returned.
			settingsCollection = new SettingsCollection(settings.Items);
		}

		public void CopyTo(IUserSetting settings)
		{
			foreach (var setting in settingsCollection.Items)
			{
				// Each value array is cloned so the target and this instance don't share byte
				// buffers.
				settings.SetValue(setting.Key, (byte[])setting.Value.Clone());
			}
		}

		public void SuppressWrite()
		{
			suppressWrite = true;
		}
	}
}
