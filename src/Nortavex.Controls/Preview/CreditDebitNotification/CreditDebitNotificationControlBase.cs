/*
 * Specializes the generic layout-grid base for credit/debit notifications by fixing its item,
 * options and document model types. Each of the four property overrides returns default, which is
 * null for these reference types.
 */
namespace Nortavex.Controls.Preview.CreditDebitNotification
{
    public class CreditDebitNotificationControlBase : LayoutGridControlBase<CreditDebitNotificationItemModel, LayoutGridOptions<CreditDebitNotificationItemModel>, CreditDebitNotificationModel>
    {
        /// <summary>
        /// Callers get null here, as from the three overrides below; a subclass can override it
        /// again to supply an instance.
        /// </summary>
        protected override System.Windows.Forms.BindingSource ModelBindingSource
        {
            get
            {
                return default;
            }
        }
        protected override System.Windows.Forms.BindingSource ItemsBindingSource
        {
            get
            {
                return default;
            }
        }
        protected override DevExpress.XtraLayout.LayoutControl LayoutControl
        {
            get
            {
                return default;
            }
        }
        protected override DevExpress.XtraGrid.Views.Grid.GridView GridItems
        {
            get
            {
                return default;
            }
        }
    }
}
