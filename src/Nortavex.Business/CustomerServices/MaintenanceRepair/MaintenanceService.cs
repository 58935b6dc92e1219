/*
 * When the maintenance service form is laid out, adds node-reorder actions to its task and
 * task-item grids, keyed by their NodeOrder columns, and a set-default action to its personnel
 * grid, keyed by MaintenancePersonnel_IsDefault.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using Nortavex.BW2Client.Extensions.Grid;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    public class MaintenanceService : BusinessSuiteBase
    {
    #region Overrides of BusinessItem

        protected override void OnLayout()
        {
            base.OnLayout();

            (Host["TGMaintenanceTasks"] as TreeGrid).AddNodeOrderActions(new NodeOrderInfo("MaintenanceTask_NodeOrder"));
            (Host["TGMaintenanceTaskItems"] as TreeGrid).AddNodeOrderActions(new NodeOrderInfo("MaintenanceTaskItem_NodeOrder"));

            (Host["TGMaintenancePersonnel"] as TreeGrid).AddSetDefaultItemAction(new SetDefaultItemInfo("MaintenancePersonnel_IsDefault"));
        }
    #endregion
    }
}
