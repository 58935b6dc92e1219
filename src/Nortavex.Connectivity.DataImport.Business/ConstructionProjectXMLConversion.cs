/*
 * Adds no behavior to XMLConversion; it only passes the configuration to the base constructor.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Connectivity.DataImport
{
    public class ConstructionProjectXMLConversion : XMLConversion
    {
        public ConstructionProjectXMLConversion(DataImportConfig config) : base(config){}
    }
}
