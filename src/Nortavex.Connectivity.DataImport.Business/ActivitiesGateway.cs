/*
 * Shared base for activity imports: rejects any create/update option other than CreateAlways and
 * requires a subject and an assigned personnel field.
 */
using System;
using System.Collections;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class ActivitiesGateway : Gateway, IGateway
    {
        public ActivitiesGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            if (config.Option != ImportOption.CreateAlways)
                throw new ArgumentException("Unsupported create/update option. Supported: Create Data");
            m_RequiredFields.Add("Activity_Subject");
            m_RequiredFields.Add("Activity_AssignedTo_Personnel_ID");
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // The activation flag goes only on new items (ID 0), and only when
            // ActivationAfterImport is set. It is set before the base import runs.
            if (ActivationAfterImport && bItem.ID == 0)
                bItem.Properties["Activity_ImportRequiresActivation"].Value = true;
            base.ImportItem(bItem, values, dbs);
        }
    }
}
