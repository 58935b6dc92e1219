/*
 * Generic collection for one kind of import entry, creating each child as T through its
 * parameterless constructor and keying every entry by its name.
 */
using System;
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportElementCollection<T> : ConfigurationElementCollection where T : DataImportElement
    {
        public DataImportElementCollection()
        {

        }

        public new T this[string name]
        {
            // BaseGet returns null when no entry has this name, so a lookup of an unknown name
            // gives null rather than throwing.
            get { return (T)base.BaseGet(name); }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            return Activator.CreateInstance<T>(); 
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            // Entries are looked up by their name (one assembly holds many gateways).
            return ((T)element).Name;
        }
    }
}
