/*
 * Imports base data rows for several business objects in one run. Each row names its business
 * object in BOID and is matched on Dimension_Code. ImportBusinessItem switches the current
 * business object per row and has BaseDataResolver create a Dimension_Code resolver for that
 * object on first use. All later lookups and registrations go to the resolver of the row's own
 * object.
 */
using System.Collections;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Connectivity.DataImport
{
    public class BaseDataGateway : Gateway, IGateway
    {
        public BaseDataGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_RequiredFields.Add("BOID");
            m_RequiredFields.Add("Dimension_Code");

            m_ItemResolver = new BaseDataResolver(p);
        }
        protected override void ImportBusinessItem(Hashtable items, DBScript dbs)
        {
            m_BOGUID = GetValue("BOID", items);
            ((BaseDataResolver)m_ItemResolver).AddCode(m_BOGUID);
            base.ImportBusinessItem(items, dbs);
        }

        protected override void CheckPropertyRequiredFields(string BOGUID, System.Text.StringBuilder missedFields)
        {
            // Do not check any of required fields;
        }

        /// <summary>
        /// Dispatches by business object GUID to one ItemIDResolver per object. ResolveID and
        /// RegisterItem throw KeyNotFoundException for a GUID that AddCode has not seen.
        /// </summary>
        class BaseDataResolver : KeyFieldResolver
        {
            Portal m_Portal;
            Dictionary<string, ItemIDResolver> m_Resolvers;

            public BaseDataResolver(Portal p)
                : base(new string[] { "BOID", "Dimension_Code" })
            {
                m_Portal = p;
                m_Resolvers = new Dictionary<string, ItemIDResolver>();
            }

            /// <summary>
            /// Empty because each per-object resolver is initialized when AddCode creates it.
            /// </summary>
            public override void Initialize()
            {
            }

            public void AddCode(string boGuid)
            {
                // A GUID already seen is skipped, so each object's resolver is built and
                // initialized only once per gateway.
                if (!m_Resolvers.ContainsKey(boGuid))
                {
                    ItemIDResolver r = new ItemIDResolver(m_Portal, boGuid, new string[] { "Dimension_Code" });
                    r.Initialize();
                    m_Resolvers.Add(boGuid, r);
                }
            }

            public override ItemUniqueId ResolveID(string[] values)
            {
                // values[0] picks the object and values[1] is the code; for example { G, X01 }
                // asks the resolver for G about code X01.
                string boGuid = values[0];
                return m_Resolvers[boGuid].ResolveID(new string[] { values[1] });
            }

            public override bool RegisterItem(ItemUniqueId id, string[] values)
            {
                string boGuid = values[0];
                return m_Resolvers[boGuid].RegisterItem(id, new string[] { values[1] });
            }

            public override bool RegisterItem(BusinessItem item)
            {
                string boGuid = item.BusinessObject.GUID;
                return m_Resolvers[boGuid].RegisterItem(item);
            }
        }
    }
}
