/*
 * Backs a dialog where the user types an expected balance for each financial account row of a tree
 * grid, then hands the grid's table back to the caller. OnCreate registers two runtime properties,
 * and OnLayoutComplete finds the grid in the host. OnControlEvent routes each cell edit through
 * one shared decimal property and copies the value into the grid's table when editing stops. OK
 * exposes the table through GetValidationData and Cancel leaves it null, so callers read it only
 * after the dialog has closed.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class AmountsOfFinancialAccounts : BusinessSuiteBase
    {
        public const string ValidationBalanceAmountPropertyKey = "Runtime_FinancialAccount_ValidationBalanceAmount";
        public const string ChartOfAccountsIdPropertyName = "Runtime_ChartOfAccounts_Id";
        
        /// <summary>
        /// Set in OnLayoutComplete; OnControlEvent relies on layout being complete before any grid
        /// event arrives.
        /// </summary>
        TreeGrid financialAccountTreeGrid;
        /// <summary>
        /// Stays null until OK is clicked, and Cancel resets it to null, which the caller treats as
        /// a cancelled dialog.
        /// </summary>
        Table validationData;

        public Table GetValidationData()
        {
            return validationData;
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add(ValidationBalanceAmountPropertyKey, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, true, PropertyInfo.ContentType.ctNormal);
            Properties.Add(ChartOfAccountsIdPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, PropertyInfo.ContentType.ctNormal);
        }

        BusinessProperty BalanceEditProperty => Properties[ValidationBalanceAmountPropertyKey];

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            financialAccountTreeGrid = (TreeGrid)Host["TGAaccountBalanceAmounts"];
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // One property is the editor for every row, and it is loaded from the row's cell
            // before editing starts, so no value from a row edited earlier carries over.
            if (e is TreeGrid.BeforeEditCell beforeEditCell)
            {
                beforeEditCell.Handled = true;
                beforeEditCell.EditProperty = BalanceEditProperty;
                BalanceEditProperty.Value = financialAccountTreeGrid.InnerTable.GetValueAsDecimal(beforeEditCell.RowIndex, ValidationBalanceAmountPropertyKey);
            }
            else if (e is TreeGrid.BeforeStopEdit beforeStopEdit)
            {
                // Clearing EditProperty, writing the edited decimal into the table column of the
                // same key and then refreshing makes the grid show the new amount.
                beforeStopEdit.Handled = true;
                beforeStopEdit.EditProperty = null;
                financialAccountTreeGrid.InnerTable.SetValue(beforeStopEdit.RowIndex, ValidationBalanceAmountPropertyKey, BalanceEditProperty.ValueAsDecimal);
                financialAccountTreeGrid.RefreshDataLocal();
            }

            base.OnControlEvent(sender, e);

            if (e.Name == "Click")
            {
                if (sender.Name == "OKButton")
                {
                    validationData = financialAccountTreeGrid.InnerTable;
                    Close();
                }
                else if (sender.Name == "CancelButton")
                {
                    validationData = null;
                    Close();
                }
            }
        }
    }
}
