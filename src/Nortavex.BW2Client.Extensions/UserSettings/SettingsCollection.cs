using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.UserSettings
{
    /// <summary>
    /// User parameters class
    /// </summary>
    public class SettingsCollection
    {

        /// <summary>
        /// Parameters
        /// </summary>
        private IDictionary<string, byte[]> items = null;

        /// <summary>
        /// Changed keys
        /// </summary>
        readonly HashSet<string> changedItemKeys = null;

        /// <summary>
        /// Constructor.
        /// </summary>
        public SettingsCollection()
        {
            // Keys are matched case-insensitively; SetValue also lowercases them before storing.
            items = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
            changedItemKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="items">Business item parameters</param>
        public SettingsCollection(IDictionary<string, byte[]> items) : this()
        {
            foreach (var item in items)
            {
                // Add throws if two keys differ only in case, because the comparer treats them as
                // equal.
                this.items.Add(item.Key, item.Value);
            }
        }

        /// <summary>
        /// Get dictionary of user parameters
        /// </summary>
        public IDictionary<string, byte[]> Items 
        {
            get { return items; }
        }

        /// <summary>
        /// Gets changed parameters.
        /// </summary>
        public IEnumerable<KeyValuePair<string, byte[]>> ChangedItems
        {
            // Reports only keys that are still present; removed keys drop out of this list.
            get { return items.Where(x => changedItemKeys.Contains(x.Key)); }
        }

        /// <summary>
        /// Check is key exists
        /// </summary>
        /// <param name="key">Key</param>
        public bool KeyExists(string key)
        {
            return items.ContainsKey(key);
        }

        /// <summary>
        /// Gets a value indicating whether no parameters are saved.
        /// </summary>
        public bool IsEmpty
        {
            get { return !items.Any(); }
        }

        /// <summary>
        /// Set byte[] value
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, byte[] value)
        {
            if (string.IsNullOrEmpty(key))
                throw new ArgumentNullException("key");
            if (value == null)
                throw new ArgumentNullException("value");

            // New keys are stored lowercased; the HashSet of changed keys compares without case,
            // like the dictionary.
            key = key.ToLower(CultureInfo.InvariantCulture);
            byte[] oldValue;
            if (items.TryGetValue(key, out oldValue))
            {
                // Writing identical bytes is a no-op, so the key is not marked changed.
                if (!oldValue.SequenceEqual(value))
                {
                    items[key] = value;
                    changedItemKeys.Add(key);
                } 
            }
            else
            {
                items.Add(key, value);
                changedItemKeys.Add(key);
            }
        }

        /// <summary>
        /// Set user parameter value of type string.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, string value)
        {
            using (MemoryStream ms = new MemoryStream())
            using (var writer = new BinaryWriter(ms))
            {
                // Null is stored as an empty string, so GetString gives back "" for it.
                // BinaryWriter adds a length prefix in front of the text.
                writer.Write(value ?? string.Empty);
                SetValue(key, ms.ToArray());
            }
        }

        /// <summary>
        /// Set user parameter value of type integer.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, int value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Set user parameter value of type boolean.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, bool value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Get bytes by key
        /// </summary>
        /// <param name="key">Key</param>
        public byte[] GetBytes(string key)
        {
            byte[] val;
            if (!items.TryGetValue(key, out val))
            {
                return null;
            }
            return val;
        }

        /// <summary>
        /// Get integer by key
        /// </summary>
        /// <param name="key">Key</param>
        public int GetInteger(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(int);
            // Assumes at least 4 bytes were stored; a value saved as a byte or short makes
            // BitConverter throw.
            return BitConverter.ToInt32(data, 0);
        }

        /// <summary>
        /// Retrieves the integer value of the default option passed,
        /// if it exists. Otherwise the value associated with the
        /// default option.
        /// </summary>
        public int GetIntegerOrDefault(string key, int defaultValue)
        {
            int optionInt = GetInteger(key);
            // Only a missing key returns defaultValue; a stored 0 is returned as is.
            if (KeyExists(key))
            {
                return optionInt;
            }
            else
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// Get string by key
        /// </summary>
        /// <param name="key">Key</param>
        public string GetString(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return string.Empty;
            string result = null;
            using (MemoryStream ms = new MemoryStream(data))
            using (BinaryReader reader = new BinaryReader(ms))
            {
                // Reads only values written by the string SetValue, which start with a length
                // prefix.
                result = reader.ReadString();
            }
            return result;
        }

        /// <summary>
        /// Get boolean by key
        /// </summary>
        /// <param name="key">Key</param>
        public bool GetBoolean(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(bool);
            // A value saved with the byte overload is read back as true for any non-zero byte.
            return BitConverter.ToBoolean(data, 0);
        }

        /// <summary>
        /// Get long by key
        /// </summary>
        /// <param name="key">Key</param>
        public long GetLong(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(long);
            return BitConverter.ToInt64(data, 0);
        }

        /// <summary>
        /// Get double by key
        /// </summary>
        /// <param name="key">Key</param>
        public double GetDouble(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(double);
            return BitConverter.ToDouble(data, 0);
        }

        /// <summary>
        /// Get single by key
        /// </summary>
        /// <param name="key">Key</param>
        public float GetSingle(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(Single);
            return BitConverter.ToSingle(data, 0);
        }

        /// <summary>
        /// Get date by key
        /// </summary>
        /// <param name="key">Key</param>
        public DateTime GetDate(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return default(DateTime);
            // Ticks are stored without the DateTime Kind, so the result is always Unspecified.
            return new DateTime(BitConverter.ToInt64(data, 0));
        }

        /// <summary>
        /// Clear
        /// </summary>
        public void Clear()
        {
            items.Clear();
            changedItemKeys.Clear();
        }

        /// <summary>
        /// Remove value by key
        /// </summary>
        /// <param name="key">Key</param>
        public void RemoveValue(string key)
        {
            // The removal is not recorded among the changed keys.
            items.Remove(key);
        }

        /// <summary>
        /// Removes all parameters from the collection, where the key starts with the specified key.
        /// </summary>
        public void RemoveAllValuesByPrefix(string key)
        {
            // The dictionary is rebuilt, so a reference taken earlier from Items no longer sees
            // later changes.
            items = items.Where(x => !x.Key.StartsWith(key, StringComparison.OrdinalIgnoreCase))
                        .ToDictionary(x => x.Key, x => x.Value, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Copy values
        /// </summary>
        /// <param name="settings">Target settings collection</param>
        public void CopyTo(SettingsCollection settings)
        {
            foreach (var item in items)
            {
                // Copies are cloned so the two collections never share the same arrays; equal
                // values in the target are not marked changed.
                settings.SetValue(item.Key, (byte[])item.Value.Clone());
            }
        }

        /// <summary>
        /// Set user parameter value of type byte.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, byte value)
        {
            // Stored as one byte; read it back with GetBytes, because GetInteger needs 4 bytes.
            SetValue(key, new[] { value });
        }

        /// <summary>
        /// Set user parameter value of type short.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, short value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Set user parameter value of type long.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, long value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Set user parameter value of type double.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, double value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Set user parameter value of type DateTime.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, DateTime value)
        {
            // Only the ticks are stored; GetDate reads them back.
            SetValue(key, BitConverter.GetBytes(value.Ticks));
        }

        /// <summary>
        /// Set user parameter value of type char.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, char value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        /// <summary>
        /// Set user parameter value of type float.
        /// </summary>
        /// <param name="key">Key</param>
        /// <param name="value">Value</param>
        public void SetValue(string key, float value)
        {
            SetValue(key, BitConverter.GetBytes(value));
        }

        public void SetValue(string key, Table value)
        {
            // Stored as the table's own byte form; GetTable rebuilds it with SetBytes.
            SetValue(key, value.GetBytes());
        }

        public Table GetTable(string key)
        {
            byte[] data = GetBytes(key);
            if (data == null)
                return null;
            var table = new Table();
            table.SetBytes(data);
            return table;
        }

        /// <summary>
        /// Marks all parameters as changed.
        /// </summary>
        public void MarkAllChanged()
        {
            // Used to force a full save, for example after loading with the dictionary
            // constructor.
            changedItemKeys.UnionWith(Items.Keys);
        }
    }
}
