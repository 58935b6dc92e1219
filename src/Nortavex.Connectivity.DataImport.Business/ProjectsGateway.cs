/*
 * Imports projects while keeping Project_Code out of the normal property assignment. SetProperty
 * stores each incoming code under the item's GUID. After the base import queues the item,
 * ImportItem adds an SQL UPDATE that writes the stored code. New items are matched by a resolver
 * expression in that UPDATE, and existing ones by their numeric id. Items are matched on
 * Project_Code unless a resolver is supplied.
 */
using System.Collections;


using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
    internal class ProjectsGateway : Gateway, IGateway
    {
        /// <summary>
        /// Maps an item GUID to the Project_Code text read for it, filled by SetProperty and read
        /// by ImportItem.
        /// </summary>
        private Hashtable m_Projects = new Hashtable();

        public ProjectsGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Projects.Objects.Project.Guid;

            // Without a supplied resolver, existing projects are identified by Project_Code.
            if (itemResolver == null)
            {
                m_ItemResolver = new KeyFieldTableResolver(p, "Project_Code");
            }

            m_RequiredFields.Add("Project_Name");
            m_RequiredFields.Add("Project_Execution_Personnel_ID");
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // Only new items, those with ID 0, are flagged for activation after import.
            if ((ActivationAfterImport) && (bItem.ID == 0))
            {
                bItem.Properties["Project_ImportRequiresActivation"].Value = true;
            }

            base.ImportItem(bItem, values, dbs);

            // New items have no id yet, so the WHERE clause uses a resolver expression tied to the
            // item GUID inside the same script.
            if (m_Projects.ContainsKey(bItem.GUID))
            {
                if (bItem.ID == 0)
                {
                    dbs.AddSQL("UPDATE terpProjects SET Project_Code=" + BW2GlobalModule.CDBStr(m_Projects[bItem.GUID]) + " WHERE Project_ID = " + OblaTec.BW2Browser.BusinessObjects.ResolveID.GetResolverString(dbs, bItem.GUID));
                }
                else
                {
                    dbs.AddSQL("UPDATE terpProjects SET Project_Code=" + BW2GlobalModule.CDBStr(m_Projects[bItem.GUID]) + " WHERE Project_ID = " + bItem.ID);
                }
            }
        }

        protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            if (prop.Name == "Project_Code")
            {
                // Each item GUID can hold only one code, so a second Project_Code for the same
                // item makes Hashtable.Add throw ArgumentException.
                m_Projects.Add(bItem.GUID, value);
            }
            else
            {
                base.SetProperty(bItem, prop, value);
            }
        }
    }
}
