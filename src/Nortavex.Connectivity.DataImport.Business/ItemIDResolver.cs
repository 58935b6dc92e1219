using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Resolves the ids of the items of one business object by their key fields (for example
    /// Dimension_Code); items of other business objects that share the table are not matched.
    /// </summary>
    public class ItemIDResolver : KeyFieldTableResolver
    {
        private readonly string m_BOGUID;

        public ItemIDResolver(Portal p, string boGuid, IEnumerable<string> fields)
            : base(p, fields)
        {
            m_BOGUID = boGuid;
        }

        public override void Initialize()
        {
            string tableName = m_Portal.ConfigurationInfo.GetTableByColumn(m_Fields[0]);
            DatabaseTableInfo tableInfo = m_Portal.ConfigurationInfo.GetTableInfo(tableName);

            Initialize(tableName, tableInfo.IDColumn, "Item_BOID = @1", m_Portal.GetItemIDbyGUID(m_BOGUID));
        }
    }
}
