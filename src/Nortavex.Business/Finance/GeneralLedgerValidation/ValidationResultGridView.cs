/*
 * Displays a table set from outside in its single grid.
 */
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class ValidationResultGridView : BusinessSuiteBase
    {
        private TreeGrid detailTreeGrid;

        /// <summary>
        /// Set this before the grid refreshes; each refresh hands the grid this same table, which
        /// is null if it was never set.
        /// </summary>
        public Table Details { get; set; }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // Looked up only after layout completes, so earlier events do not match it.
            detailTreeGrid = (TreeGrid)Host["TGResult"];
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender == detailTreeGrid)
            {
                if (e is TreeGrid.RefreshingData refreshingData && !EnteringEditmode)
                {
                    refreshingData.Table = Details;
                    return;
                }
            }
        }


    }

}
