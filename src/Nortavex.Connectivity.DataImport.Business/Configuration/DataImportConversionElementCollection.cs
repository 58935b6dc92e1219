/*
 * Collection of conversion entries, keyed and built by the generic base.
 */
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportConversionElementCollection : DataImportElementCollection<DataImportConversionElement>
    {
    }
}
