/*
 * String settings parsed from Param elements, using the name attribute as key and the element text
 * as value. The typed getters return null when a name is absent, and an instance can be copied and
 * then overlaid with MergeFrom.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Nortavex.Connector.Portal.Settings
{
    public class SettingsDictionaryBase
    {
        protected readonly Dictionary<string, string> dictionary;

        public SettingsDictionaryBase(string xml)
        {
            // Null or empty xml gives empty settings, so every getter returns null.
            if (string.IsNullOrEmpty(xml))
            {
                dictionary = new Dictionary<string, string>();
                return;
            }

            // Param elements are found at any depth. ToDictionary throws on a duplicate name, and
            // a Param without a name attribute gives a null key, which also throws.
            dictionary = XElement.Parse(xml).Descendants("Param").ToDictionary(p => (string)p.Attribute("name"), p => p.Value);
        }

        public SettingsDictionaryBase(SettingsDictionaryBase source)
        {
            // Entries are copied into a new dictionary, so later merges into this instance leave
            // the source untouched.
            dictionary = new Dictionary<string, string>(source.dictionary);
        }

        /// <summary>
        /// Source values win on a conflict, and keys present only in this instance are kept.
        /// </summary>
        public void MergeFrom(SettingsDictionaryBase source)
        {
            foreach (var pair in source.dictionary)
            {
                dictionary[pair.Key] = pair.Value;
            }            
        }

        public bool? GetBoolean(string name)
        {
            // A present but unparsable value throws FormatException: "True" gives true, while
            // "yes" throws.
            return dictionary.ContainsKey(name) ? Convert.ToBoolean(dictionary[name]) : (bool?) null;
        }

        public bool GetDefaultTrueBoolean(string name)
        {
            // An absent name gives true, and an explicit "false" gives false.
            return GetBoolean(name) ?? true;
        }

        public DateTime? GetDateTime(string name)
        {
            // Convert.ToDateTime parses with the current culture.
            return dictionary.ContainsKey(name) ? Convert.ToDateTime(dictionary[name]) : (DateTime?)null;
        }

        public int? GetInt32(string name)
        {
            return dictionary.ContainsKey(name) ? Convert.ToInt32(dictionary[name]) : (int?)null;
        }

        public string GetString(string name)
        {
            return dictionary.ContainsKey(name) ? Convert.ToString(dictionary[name]) : null;
        }
    }
}
