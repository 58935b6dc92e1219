/*
 * Adds node reordering to a maintenance task's form and declares a plain data holder for one
 * product line of a task item.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using Nortavex.BW2Client.Extensions.Grid;
using System.Linq;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    public class MaintenanceTask : BusinessSuiteBase
    {
        #region Overrides of BusinessItem

        protected override void OnLayout()
        {
            base.OnLayout();

            var nodeOrderInfo = new NodeOrderInfo("MaintenanceTaskItem_NodeOrder");
            // Takes the first TreeGrid among the host's controls; First() throws if the form has
            // none.
            Host.GetControls().OfType<TreeGrid>().First().AddNodeOrderActions(nodeOrderInfo);
        }
    #endregion
    }

    /// <summary>
    /// Holds a product line's IDs for item, service, product and variant, with its quantity and
    /// name; it has no behaviour of its own.
    /// </summary>
    public class MaintenanceTaskProductLineData
	{
        public long MaintenanceTaskItemId { get; set; }

        public long MaintenanceServiceId { get; set; }

		public long ProductId { get; set; }

		public long ProductVariantId { get; set; }

		public decimal Quantity { get; set; }

		public string Name { get; set; }
	}
}
