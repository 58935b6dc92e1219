/*
 * Abstract SQL description; XmlInclude lets serialized XML carry any of the three listed
 * subclasses.
 */
using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    [XmlInclude(typeof(SQLInfo))]
    [XmlInclude(typeof(CustomSQLInfo))]
    [XmlInclude(typeof(TemplateSQLInfo))]
    public abstract class SQLBaseInfo
    {

    }
}
