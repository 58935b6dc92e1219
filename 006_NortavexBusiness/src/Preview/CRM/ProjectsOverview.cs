using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Authentication;
using OblaTec.BW2Browser.Configuration;
using OblaTec.BW2Browser.Configuration.Project.Workflow;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Controls.ActivitiesGrid;
using OblaTec.BW2Browser.Controls.ActivitiesGrid.Models;
using OblaTec.BW2Browser.Controls.Calendar;
using OblaTec.BW2Browser.Controls.CapacityControl;
using OblaTec.BW2Browser.Controls.DataGrid;
using static OblaTec.BW2Browser.Controls.Gantt;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Languages;
using OblaTec.BW2Browser.Providers;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.Controls;
using OblaTec.Controls.ComboList;
using OblaTec.Controls.Components;
using OblaTec.Controls.Gantt;
using OblaTec.Controls.MenuBar;
using OblaTec.Controls.Popup;
using OblaTec.Controls.ScheduleUsage;
using OblaTec.Controls.Waiting;
using OblaTec.MicrosoftPlanManager;
using Nortavex.Business.Common.Business;
using Nortavex.Business.FinancialMessages;
using Nortavex.Business.Preview;
using Nortavex.Business.Projects.ScheduleUsage;
using Nortavex.Business.QueryEditor;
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
            // Zero is returned here as the folder filter id.
            return 0;
        }

        public uint? GetMaxFolders()
        {
            // A negative registry value gives null for the folder limit. Zero or more is converted
            // to an unsigned limit, and zero yields a limit of zero.
            return Constants.Projects.Registry.ExplorerProjectIdentifiersNumber.Value >= 0 ?
                    Convert.ToUInt32(Constants.Projects.Registry.ExplorerProjectIdentifiersNumber.Value) : (uint?)null;
        }
    }
}
