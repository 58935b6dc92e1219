/*
 * Specializes the layout-grid base for statement items and the account statement model, but each
 * of the four overridden members returns null, so no binding sources, layout control or grid view
 * are supplied at this level.
 */
using System.Windows.Forms;

using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraLayout;

namespace Nortavex.Controls.Preview.AccountStatement
{
    public class AccountStatementControlBase : LayoutGridControlBase<FinancialStatementItemModel, LayoutGridOptions<FinancialStatementItemModel>, AccountStatementModel>
    {
        protected override BindingSource ModelBindingSource
        {
            get { return null; }
        }

        protected override BindingSource ItemsBindingSource
        {
            get { return null; }
        }

        protected override LayoutControl LayoutControl
        {
            get { return null; }
        }

        protected override GridView GridItems
        {
            get { return null; }
        }
    }
}
