/*
 * Dialog item where the user picks a team and, when delivery is needed, a warehouse for a new
 * support request. The values live in runtime properties created in OnCreate and exposed through
 * typed accessors. RequiresDelivery is a plain auto-property that the caller sets and that both
 * OnLayout and the OK check read.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public class TeamWarehouseSelection : BusinessItem
    {
        public bool RequiresDelivery { get; set; }

        public long CompanySiteId
        {
            get { return Properties["Runtime_CompanySite_ID"].ValueAsInt64; }
            set { Properties["Runtime_CompanySite_ID"].Value = value; }
        }

        public long WarehouseId
        {
            get { return Properties["Runtime_Warehouse_ID"].ValueAsInt64; }
            set { Properties["Runtime_Warehouse_ID"].Value = value; }
        }

        public long TeamId
        {
            get { return Properties["Runtime_Team_ID"].ValueAsInt64; }
            set { Properties["Runtime_Team_ID"].Value = value; }
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            // With delivery, the warehouse must be filled in. Without it, the warehouse is cleared
            // to 0, made optional and locked, so no stale proposal comes back.
            if (RequiresDelivery)
            {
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

            Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);

            BusinessProperty prop = Properties.Add("Runtime_Team_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            prop.BrowseGUID = Constants.Organization.Objects.Team.Guid;
            // Only active teams pass validation, and a team must be chosen.
            prop.UserValidationRuleSQL = "(Team_Active=1)";
            prop.RequiresValue = true;

            BusinessProperty prop2 = Properties.Add("Runtime_Warehouse_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            prop2.BrowseGUID = Constants.Warehouse.Objects.Warehouse.Guid;
            // A warehouse must belong to the chosen company site, or to any site when the site is
            // 0, and to a company passing the Warehouses permission template.
            prop2.UserValidationRuleSQL = "(Warehouse_CompanySite_ID = [{Runtime_CompanySite_ID}] OR [{Runtime_CompanySite_ID}] = 0) AND EXISTS (SELECT 1 FROM terpCompanies WHERE [{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}] AND Warehouse_Company_ID = Company_ID)";
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (e.Name == "Click")
            {
                switch (sender.Name)
                {
                    case "btnOk":
                        // OK is refused while no team is chosen, or while a delivery has no
                        // warehouse. In that case the message is shown, the click is marked
                        // handled and DialogResult stays unset.
                        if (TeamId == 0 || (WarehouseId == 0 && RequiresDelivery))
                        {
                            ShowInformation<OblaTec.BW2Browser.IInteractive>("EnterBothSupplierAndWarehouse", "Prime", false, null);
                            e.Handled = true;
                            return;
                        }
                        DialogResult = BW2DialogResult.OK;
                        break;
                }
            }
        }
    }
}
