/*
 * Resolves item IDs from a dimension's code and parent dimension ID, using existing rows loaded
 * once when the resolver is built. The base resolver matches on the two key columns given to its
 * constructor, in that order.
 */
using System;
using OblaTec.BusinessSuite.SharedClasses;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    [Obsolete("This class will be removed in future versions")]
    internal class IdentifierResolver : KeyFieldTableResolver
    {
        public long ItemId { get; private set; }

        public IdentifierResolver(Portal p, IdentifierHelper identifierHelper, long itemId)
            : base(p, new string[] { "Dimension_Parent_Dimension_ID", "Dimension_Code" })
        {
            this.ItemId             = itemId;
            m_IdentifierHelper      = identifierHelper;
            // The helper builds the query for itemId, and the selected columns include both key
            // columns the base matches on.
            string query            = m_IdentifierHelper.LinkSQLStatement(itemId, 
                "Dimension_ID, Dimension_Parent_Dimension_ID, Dimension_Code ", "");
            m_ExistingItemsTable = 
                m_Portal.GetTableNoCacheUpdate(query);
        }

        public ItemUniqueId ResolveID(string code, long parentCodeID)
        {
            if (m_ExistingItemsTable == null || m_ExistingItemsTable.RowCount == 0)
            {
                return null;
            }

            // The order must match the key column list: parentCodeID 42 and code "A1" give {"42",
            // "A1"}.
            string[] keyValues = new string[] 
            {
                parentCodeID.ToString(),
                code
            };

            return base.ResolveID(keyValues);
        }

        private IdentifierHelper    m_IdentifierHelper;
    }
}
