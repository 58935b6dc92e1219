/*
 * Configuration entry for a conversion, which adds an optional associatedFileExtensions attribute
 * to the shared name, type and assembly settings.
 */
using System;
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportConversionElement : DataImportElement
    {
        [ConfigurationProperty("associatedFileExtensions", IsRequired = false)]
        public String AssociatedFileExtensions{
            get { return (String)this["associatedFileExtensions"]; }
            set { this["associatedFileExtensions"] = value; }
        }
        
        
       
    }
}
