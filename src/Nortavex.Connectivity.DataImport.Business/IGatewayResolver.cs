/*
 * Contract with one method taking an item, a property description and a string value, plus a
 * read-only configuration XML element.
 */
using System;
using System.Xml.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
    public interface IGatewayResolver
    {
        void ResolveID(BusinessItem bItem, OblaTec.BW2Browser.Infos.PropertyInfo prop, String value);
        XElement ConfigurationXml
        {
            get;
        }
    }
}
