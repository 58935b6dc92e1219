using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Xml.Linq;

using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// This class works in conjunction with all gateway extensions that use account resolver to decide if the
    /// supplied account is to be changed in the system!
    /// </summary>
    public class ContactResolver : KeyFieldTableResolver
    {
        /// <summary>
        /// Initializes a new resolver
        /// </summary>
        /// <param name="field">are to be queried to identify an existing item</param>
        public ContactResolver(OblaTec.BW2Browser.Portal p, string field)
            : base(p, field)
        {
        }

        /// <summary>
        /// Initializes a new resolver
        /// </summary>
        /// <param name="fields">are to be queried to identify an existing item</param>
        public ContactResolver(OblaTec.BW2Browser.Portal p, IEnumerable<string> fields)
            : base(p, fields)
        {
        }

        /// <summary>
        /// Returns a new XML configuration element to instantiate and initialize resolver!
        /// </summary>
        public override XElement ConfigurationXml
        {
            get
            {
                XElement element = base.ConfigurationXml;
                // The name is set back to the base resolver name so the config section can load
                // the element again.
                element.Attribute("name").Value = "KeyFieldTableResolver";  // ConfigurationSection does not understand ContactResolver tag at the moment...

                return element;
            }
        }

        /// <summary>
        /// Resolves an existing item from the values of the key fields
        /// </summary>
        public override ItemUniqueId ResolveID(string[] values)
        {
            ItemUniqueId item = null;
            // Empty values add no filter, so a row with blank key fields matches on the remaining
            // fields only.
            for (int i = 0; i < values.Length; i++)
            {
                if(!String.IsNullOrEmpty(values[i]))
                {
                    m_ExistingItemsTable.Filters.Add(m_ExistingItemsTable.Columns.get_Column(m_Fields[i]).Index, OblaTec.BW2Browser.Tools.FilterOperator.equal, values[i]);
                }
            }
            m_ExistingItemsTable.Filters.Filter();

            // Zero or several matches resolve to null, so ambiguous keys are treated as new items.
            if (m_ExistingItemsTable.RowCount == 1)
            {
                long id = Convert.ToInt64(m_ExistingItemsTable.GetValue(0, 0));
                // IDs in the change list get the false flag; all others use the default
                // ItemUniqueId.
                if (m_ChangeList.Contains(id))
                {
                    item = new ItemUniqueId(id, false);
                }
                else
                {
                    item = new ItemUniqueId(id);
                }
            }

            // Filters are cleared and reapplied so the next lookup starts from the full table.
            m_ExistingItemsTable.Filters.Clear();
            m_ExistingItemsTable.Filters.Filter();

            return item;
        }
    }
}
