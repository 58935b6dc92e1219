using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    /// <summary>
    /// A gateway entry may name the configuration object that its own settings editor shows.
    /// </summary>
    public class DataImportGatewayElement : DataImportElement
    {
        /// <summary>
        /// GUID of the object the dynamic configuration editor hosts for this gateway's settings;
        /// empty for the generic XML editor.
        /// </summary>
        [ConfigurationProperty("configurationEditor", IsRequired = false)]
        public string ConfigurationEditor
        {
            get { return (string)this["configurationEditor"]; }
        }
    }
}
