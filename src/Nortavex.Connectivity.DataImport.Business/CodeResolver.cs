using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.DataImport
{
    public class CodeResolver : KeyFieldTableResolver
    {
        private List<string> m_CodeGuids = new List<string>();

        public CodeResolver(Portal p)
            : base(p, new string[] { "Dimension_Code", "Dimension_BOID", "Item_GUID" })
        { }

        /// <summary>
        /// Add a new code.
        /// </summary>
        /// <param name="GUID">
        /// GUID of code type.
        /// </param>
        public void AddCode(string GUID)
        {
            m_CodeGuids.Add(GUID);
        }

        /// <summary>
        /// Gets the object as a <see cref="System.Xml.Linq.XElement"/> object.
        /// </summary>
        public override XElement ConfigurationXml
        {
            get
            {
                XElement xml = base.ConfigurationXml;
                xml.Attribute("name").Value = this.GetType().ToString();
                return xml;
            }
        }

        /// <summary>
        /// Resolves the id.
        /// </summary>
        /// <param name="values">
        /// An array of key field.
        /// </param>
        /// <returns>
        /// The <see cref="ItemUniqueId"/> of the found item, or null.
        /// </returns>
        public override ItemUniqueId ResolveID(string[] values)
        {
            ItemUniqueId id = null;
            for (int i = 0; i < values.Length; i++)
            {
                // Filters follow the order of the key fields, so values must line up with m_Fields
                // index by index; extra fields beyond values are not filtered.
                m_ExistingItemsTable.Filters.Add(m_ExistingItemsTable.Columns.get_Column(m_Fields[i]).Index, OblaTec.BW2Browser.Tools.FilterOperator.equal, values[i]);
            }

            m_ExistingItemsTable.Filters.Filter();

            if (m_ExistingItemsTable.RowCount > 0)
            {
                // Column 3 is the Item_GUID column appended in Initialize, after Dimension_ID and
                // the two non-GUID key fields.
                object tmpGuid = m_ExistingItemsTable.GetValue(0, 3);
                string itemGuid = "";
                if (tmpGuid != null)
                {
                    itemGuid = tmpGuid.ToString();
                }
                long itemID = Convert.ToInt64(m_ExistingItemsTable.GetValue(0, 0));

                // Items registered in the change list during this import are marked so that later
                // lookups know they were touched in this run.
                if (m_ChangeList.Contains(itemID))
                {
                    id = new ItemUniqueId(itemID, 0, itemGuid, true);
                }
                else
                {
                    id = new ItemUniqueId(itemID, 0, itemGuid);
                }
            }

            // Filters are cleared after every lookup so the next call starts from the full table.
            m_ExistingItemsTable.Filters.Clear();
            m_ExistingItemsTable.Filters.Filter();

            return id;
        }

        /// <summary>
        /// Initializes this IDResolver. It is necessary to call this method before ResolveID call for a first time.
        /// </summary>
        public override void Initialize()
        {
            // Without at least one code type the WHERE clause would be empty and the query
            // invalid.
            if (m_CodeGuids.Count == 0)
            {
                throw new Exception("List of code GUIDs are empty");
            }

            StringBuilder fields = new StringBuilder();
            // Item_GUID is not a database column; it is added to the table afterwards.
            foreach (var f in m_Fields)
            {
                if (f != "Item_GUID")
                {
                    fields.Append(", " + f);
                }
            }

            StringBuilder boids = new StringBuilder();
            for (int i = 0; i < m_CodeGuids.Count; i++)
            {
                if (i != 0)
                {
                    boids.Append(" OR ");
                }
                // Each code type GUID is turned into its BOID; for two GUIDs this gives
                // "Dimension_BOID=a OR Dimension_BOID=b".
                boids.Append("Dimension_BOID=" + m_Portal.GetItemIDbyGUID(m_CodeGuids[i]));
            }

            string sql = "SELECT Dimension_ID " + fields.ToString() + " FROM terpDimensions WHERE " + boids.ToString();
            m_ExistingItemsTable = m_Portal.GetTableNoCacheUpdate(sql);
            // The GUID column stays empty for loaded rows, so ResolveID returns an empty GUID for
            // existing codes.
            m_ExistingItemsTable.Columns.Add("Item_GUID", DataTypeEnum.tString);

            m_ChangeList.Clear();
        }

        /// <summary>
        /// Resolves the code of an already existing item.
        /// </summary>
        /// <param name="id">
        /// Identifier of resolved item.
        /// </param>
        /// <param name="boid">
        /// Business object identifier of the code type.
        /// </param>
        /// <returns>
        /// The code, or an empty string if not found.
        /// </returns>
        public string ResolveCode(long id, long boid)
        {
            string name = "";
            // Filters on both the item ID and the code type, so one code is returned per type.
            m_ExistingItemsTable.Filters.Add(m_ExistingItemsTable.Columns.get_Column("Dimension_ID").Index, OblaTec.BW2Browser.Tools.FilterOperator.equal, id);
            m_ExistingItemsTable.Filters.Add(m_ExistingItemsTable.Columns.get_Column("Dimension_BOID").Index, OblaTec.BW2Browser.Tools.FilterOperator.equal, boid);
            m_ExistingItemsTable.Filters.Filter();

            if (m_ExistingItemsTable.RowCount > 0)
            {
                // Returns an empty string when no row matches.
                name = (string)m_ExistingItemsTable.GetValue(0, m_ExistingItemsTable.Columns.get_Column("Dimension_Code").Index);
            }

            m_ExistingItemsTable.Filters.Clear();
            m_ExistingItemsTable.Filters.Filter();

            return name;
        }
    }
}
