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
            get { return (T)base.BaseGet(name); }
        }

        protected override ConfigurationElement CreateNewElement()
        {
            // Activator.CreateInstance requires T to have a public parameterless constructor.
            return Activator.CreateInstance<T>(); 
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            // Only the assembly file name is used as the key; the type name plays no part in
            // lookups or duplicate checks.
            return ((T)element).AssemblyFileName;
        }
    }
}
