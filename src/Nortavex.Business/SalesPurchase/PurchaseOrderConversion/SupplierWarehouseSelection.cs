/*
 * A supplier and warehouse picker dialog built as a business item whose three ids live in runtime
 * properties added in OnCreate, and the typed properties read and write those properties by name.
 * OnLayout reads RequiresDelivery to make the warehouse mandatory or to lock it at 0, so that flag
 * needs setting before layout runs. The chosen company site filters which warehouses pass
 * validation, and the OK click repeats the layout's rule before returning OK.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using Nortavex.Business;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>
    /// Dialog for picking supplier and warehouse; the warehouse is required only when delivery is
    /// needed.
    /// </summary>
    public class SupplierWarehouseSelection : BusinessItem
    {
        /// <summary>
        /// A plain field, not stored in Properties, so it is not part of the item's property
        /// values; only OnLayout and the OK check read it.
        /// </summary>
        public bool RequiresDelivery { get; set; }

        /// <summary>
        /// Feeds the [{Runtime_CompanySite_ID}] placeholder in the warehouse validation SQL set up
        /// in OnCreate.
        /// </summary>
        public long CompanySiteId
        {
            get
            {
                return Properties["Runtime_CompanySite_ID"].ValueAsInt64;
            }
            set
            {
                Properties["Runtime_CompanySite_ID"].Value = value;
            }
        }

        public long WarehouseId
        {
            get
            {
                return Properties["Runtime_Warehouse_ID"].ValueAsInt64;
            }
            set
            {
                Properties["Runtime_Warehouse_ID"].Value = value;
            }
        }

        public long SupplierId
        {
            get
            {
                return Properties["Runtime_Supplier_Account_ID"].ValueAsInt64;
            }
            set
            {
                Properties["Runtime_Supplier_Account_ID"].Value = value;
            }
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            //if delivery is not needed, zero the warehouse Id and disable
            if (RequiresDelivery)
            {
                // With delivery the warehouse is mandatory, the same rule the OK check enforces.
                Properties["Runtime_Warehouse_ID"].RequiresValue = true;
            }
            else
            {
                Properties["Runtime_Warehouse_ID"].Value = 0;
                Properties["Runtime_Warehouse_ID"].RequiresValue = false;
                Properties["Runtime_Warehouse_ID"].ReadOnly = true;
            }
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            // All three properties are added here, so the typed getters and setters work only once
            // OnCreate has run; each starts at 0, which the OK check treats as not chosen.
            Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);

            var bp = Properties.Add("Runtime_Supplier_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            bp.BrowseGUID = Constants.Accounts.Groups.Accounts.Guid;
            // The supplier is always mandatory, while the warehouse's requirement is decided later
            // in OnLayout.
            bp.RequiresValue = true;

            bp = Properties.Add("Runtime_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            bp.BrowseGUID = Constants.Warehouse.Objects.Warehouse.Guid;

            // A site of 0 allows warehouses of any site the user's role permits.
            bp.UserValidationRuleSQL = "(Warehouse_CompanySite_ID = [{Runtime_CompanySite_ID}] OR [{Runtime_CompanySite_ID}] = 0) AND EXISTS (SELECT 1 FROM terpCompanies WHERE [{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}] AND Warehouse_Company_ID = Company_ID)";
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only Click events from btnOk are handled; other events and controls only get the
            // base handling.
            if (e.Name == "Click")
            {
                switch (sender.Name)
                {
                    case "btnOk":
                        // Handled keeps the dialog open after the message, so OK never returns an
                        // incomplete choice.
                        if (SupplierId == 0 || (WarehouseId == 0 && RequiresDelivery))
                        {
                            ShowInformation<IInteractive>("EnterBothSupplierAndWarehouse", "Prime", false, null);
                            e.Handled = true;
                        }
                        else
                        {
                            // Reached only with a supplier and, when delivery is needed, a
                            // warehouse.
                            DialogResult = BW2DialogResult.OK;
                        }
                        break;
                }
            }
        }
    }
}
