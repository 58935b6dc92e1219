/*
 * Configuration section that exposes four named collections of import parts: gateways,
 * conversions, readers and trackers. Each collection is a child element of the section whose
 * entries are listed with add, removed with remove and cleared with clear, and each entry is keyed
 * by its name attribute. Callers read the section and then look up an entry by name through a
 * collection's indexer.
 */
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportSection : ConfigurationSection
    {

        public DataImportSection()
        {
                       
        }                                    
      

        /// <summary>
        /// For example, a gateways element holding one add child with name, assemblyFileName and
        /// typeName attributes defines one gateway. The same add, clear and remove tag names apply
        /// to the three collections below.
        /// </summary>
        [ConfigurationProperty("gateways", IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(DataImportGatewayElementCollection),
            AddItemName = "add", ClearItemsName = "clear",
            RemoveItemName = "remove")]
        public DataImportGatewayElementCollection Gateways
        {
            get { return (DataImportGatewayElementCollection)this["gateways"]; }
        }

        [ConfigurationProperty("conversions", IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(DataImportConversionElementCollection),
            AddItemName = "add", ClearItemsName = "clear",
            RemoveItemName = "remove")]
        public DataImportConversionElementCollection Conversions
        {
            get { return (DataImportConversionElementCollection)this["conversions"]; }
        }

        [ConfigurationProperty("readers", IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(DataImportReaderElementCollection),
            AddItemName = "add", ClearItemsName = "clear",
            RemoveItemName = "remove")]
        public DataImportReaderElementCollection Readers
        {
            get { return (DataImportReaderElementCollection)this["readers"]; }
        }
        
        [ConfigurationProperty("trackers", IsDefaultCollection = false)]
        [ConfigurationCollection(typeof(DataImportTrackerElementCollection),
            AddItemName = "add", ClearItemsName = "clear",
            RemoveItemName = "remove")]
        public DataImportTrackerElementCollection Trackers
        {
            get { return (DataImportTrackerElementCollection)this["trackers"]; }
        }
        
    }
}
