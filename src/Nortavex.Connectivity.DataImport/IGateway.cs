using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Imports native portal XML and reports each item as created, updated, ignored or missed
    /// through the events.
    /// </summary>
    public interface IGateway
    {
        /// <summary>
        /// Occurs on conversion error. 
        /// A data chunk with failed rows is rasied
        /// </summary>
        event ImportEventHandler OnError;
        event ImportEventHandler OnAction;
        event ImportProgressEventHandler OnProgress;

        event ItemProcessedEventHandler OnCreateItem;
        event ItemProcessedEventHandler OnUpdateItem;
        event ItemProcessedEventHandler OnIgnoreItem;
        /// <summary>
        /// Raised for items that failed to import; trackers count these as missed.
        /// </summary>
        event ItemProcessedEventHandler OnMissItem;

        bool CancelOnError { get; set; }
        bool ActivationAfterImport { get; set; }
        bool SingleTransaction { get; set; }
        bool Canceled { get; set; }

        /// <summary>
        /// Expected to matter only when SingleTransaction is false.
        /// </summary>
        int BatchSize { get; set; }

        ImportOption ImportOption { get; set; }

        /// <summary>
        /// Executes import of native portal XML
        /// </summary>
        /// <param name="XMLData">Native portal XML</param>
        void Import(XDocument XMLData);

        /// <summary>
        /// Prepares XML import configurations to be 
        /// saved in import configuration as a connection specific parameter
        /// i.e property names and paramters for specific gateways. 
        /// </summary>
        XElement ConfigurationXml
        {
            // Holds gateway specific properties saved with the import configuration, matching the
            // Reader element of the readers.
            get;
        }

    }




    /// <summary>
    /// Occurs on conversion error
    /// </summary>
    /// <param name="AMLData">Failed conversion XML</param>
    public delegate void ImportConversionError(XDocument AMLData);
}
