/*
 * Collection of gateway entries, keyed and built by the generic base.
 */
using System.Configuration;

namespace Nortavex.Connectivity.DataImport.Configuration
{
    public class DataImportGatewayElementCollection : DataImportElementCollection<DataImportGatewayElement>
    {
    }
}
