/*
 * Holds one configured import part as read from an add entry: its name, caption key, implementing
 * type and assembly, priority, and optional configuration XML and editor type. ElementType joins
 * the type name with the assembly file's bare name into the form an import configuration's class
 * attribute uses. The name, assemblyFileName and typeName attributes are required, so each must be
 * present when the section loads.
 */
using System;
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportElement : ConfigurationElement
    {
        /// <summary>
        /// The entry's name: the key of its collection and the name an import configuration gives
        /// the part (e.g. "TextLogfileTracker").
        /// </summary>
        [ConfigurationProperty("name", IsRequired = true)]
        public String Name
        {
            get { return (String)this["name"]; }
        }

        /// <summary>
        /// Caption key of the entry in the import wizard's lists.
        /// </summary>
        [ConfigurationProperty("translationKey", IsRequired = false)]
        public String TranslationKey
        {
            get { return (String)this["translationKey"]; }
        }

        /// <summary>
        /// The implementing class as an import configuration's class attribute names it:
        /// "type name, assembly name".
        /// </summary>
        public String ElementType
        {
            // Path.GetFileNameWithoutExtension drops any folder and the extension, so typeName
            // "A.Reader" with assemblyFileName "bin\A.Readers.dll" yields "A.Reader, A.Readers".
            get { return TypeName + ", " + System.IO.Path.GetFileNameWithoutExtension(AssemblyFileName); }
        }

        [ConfigurationProperty("priority", IsDefaultCollection = false)]
        public int Priority
        {
            get { return (int)this["priority"]; }
        }
        
        [ConfigurationProperty("assemblyFileName", IsRequired = true, IsKey = true)]
        public String AssemblyFileName
        {
            get { return (String)this["assemblyFileName"]; }
            // Here and in the type and editor setters below, the stored value is replaced only
            // when it differs from the current one.
            set { if (value != this.AssemblyFileName) this["assemblyFileName"] = value; }
        }

        [ConfigurationProperty("typeName", IsRequired = true, IsKey = true)]
        public String TypeName
        {
            get { return (String)this["typeName"]; }
            set { if (value != this.TypeName) this["typeName"] = value; }
        }

        /// <summary>
        /// Held as a plain string attribute, and unlike the assembly, type and editor setters this
        /// setter writes without comparing first.
        /// </summary>
        [ConfigurationProperty("configurationXml", IsDefaultCollection = false, IsRequired = false)]
        public String ConfigurationXml
        {

            get { return (String)this["configurationXml"]; }
            set { this["configurationXml"] = value;}
        }

        /// <summary>
        /// Together with configurationEditorTypeName this names an editor class. Both are optional,
        /// and neither is joined into a type string here the way ElementType joins the implementing
        /// type.
        /// </summary>
        [ConfigurationProperty("configurationEditorAssemblyFileName", IsDefaultCollection = false, IsRequired = false)]
        public String ConfigurationEditorAssemblyFileName
        {

            get { return (String)this["configurationEditorAssemblyFileName"]; }
            set { if (value != this.ConfigurationEditorAssemblyFileName) this["configurationEditorAssemblyFileName"] = value; }
        }

        [ConfigurationProperty("configurationEditorTypeName", IsDefaultCollection = false, IsRequired = false)]
        public String ConfigurationEditorTypeName
        {
            get { return (String)this["configurationEditorTypeName"]; }
            set { if (value != this.ConfigurationEditorTypeName) this["configurationEditorTypeName"] = value; }
        }
    }
}
