/*
 * Projects overview preview that supplies folder settings through IItemFolders: a folder filter id
 * of 0 and a folder maximum read from the registry.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using static OblaTec.BW2Browser.Controls.Gantt;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex.Business.FinancialMessages;
using Nortavex.Business.Preview;
using System;
using System.Timers;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Business.Common;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Preview.CRM
{
    public class ProjectsOverview : CustomizablePreview, IItemFolders
    {
        public long GetFolderFilterId()
        {
            return 0;
        }

        /// <summary>
        /// A registry value of 5 gives 5, and any negative value gives null instead of a count.
        /// </summary>
        public uint? GetMaxFolders()
        {
            return Constants.Projects.Registry.ExplorerProjectIdentifiersNumber.Value >= 0 ?
                    Convert.ToUInt32(Constants.Projects.Registry.ExplorerProjectIdentifiersNumber.Value) : (uint?)null;
        }
    }
}
