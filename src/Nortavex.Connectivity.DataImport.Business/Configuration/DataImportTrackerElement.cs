/*
 * Tracker entry, which adds nothing to the shared import entry settings.
 */
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportTrackerElement : DataImportElement
    {
        
    }
}
