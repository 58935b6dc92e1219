/*
 * Lets a user tick invoices in a tree grid and returns the ids of the ticked ones. Callers add
 * invoice period models with AddInvoicePeriodModel, OnLayout hooks the grid's refresh event, and
 * the first refresh copies every model into the grid's table, after which later refreshes leave
 * the table alone. All cell edits share one boolean property: before an edit it is loaded from the
 * row's selection column, and when the edit stops its value goes to the matching model and back
 * into the row. Rows whose differential invoice already exists get no editor.
 */
#region Using Directives

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

#endregion Using Directives

namespace Nortavex.Business.Sales.Contracts
{
    public class InvoicePeriodSelectionDialog : BusinessItem
    {
        #region Private Fields

        /// <summary>
        /// Name of the one boolean property used as the editor for every selection cell; the column
        /// names below are the grid table's columns that FillInvoiceTable fills.
        /// </summary>
        private const string EditIsSelectedPropertyName = "Runtime_EditIsSelected";

        private const string IsSelectedColumnName = "Runtime_IsSelected";
        private const string DifferentialInvoiceExistsColumnName = "Runtime_DifferentialInvoiceExists";
        private const string InvoiceIdColumnName = "Runtime_Invoice_ID";
        private const string InvoiceBoidColumnName = "Runtime_Invoice_BOID";
        private const string DifferenceAmountColumnName = "Runtime_DifferenceAmount";
        private const string InvoiceDatePeriodStartColumnName = "Runtime_InvoiceDatePeriodStart";
        private const string InvoiceDatePeriodEndColumnName = "Runtime_InvoiceDatePeriodEnd";

        private const string TreeGridName = "TGInvoices";

        #endregion Private Fields

        #region Private Properties

        private BusinessProperty IsSelectedProperty => Properties[EditIsSelectedPropertyName];

        #endregion Private Properties

        #region Private Members

        /// <summary>
        /// Selection is held here, not in the grid; SelectedInvoiceIds reads only these models, so
        /// the grid's selection column just mirrors them.
        /// </summary>
        private List<InvoicePeriodModel> Models = new List<InvoicePeriodModel>();

        private TreeGrid InvoiceTreeGrid = null;

        /// <summary>
        /// Rows are appended without clearing the table, so without this flag every refresh would
        /// add another copy of each model.
        /// </summary>
        private bool IsModelLoadedInTreeGrid = false;

        #endregion Private Members

        #region Public Methods

        /// <summary>
        /// IsSelected starts false, and a model added after the first refresh never appears in the
        /// grid because the table is filled only once.
        /// </summary>
        public void AddInvoicePeriodModel(long invoiceId, DateTimeInterval period, bool differenceInvoiceExists, decimal differenceAmount)
        {
            InvoicePeriodModel model = new InvoicePeriodModel()
            {
                InvoiceId = invoiceId,
                DifferenceInvoiceExists = differenceInvoiceExists,
                DatePeriodEnd = period.End,
                DatePeriodStart = period.Start,
                DifferenceAmount = differenceAmount
            };

            Models.Add(model);
        }

        #endregion Public Methods

        #region Public Properties

        /// <summary>
        /// ToList takes a snapshot, so a result already returned does not change when the user
        /// edits more cells.
        /// </summary>
        public IEnumerable<long> SelectedInvoiceIds => Models.Where(model => model.IsSelected).Select(model => model.InvoiceId).ToList();

        #endregion Public Properties

        #region Protected Methods

        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add(EditIsSelectedPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true);
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            // If the host has no control of this name or it is not a TreeGrid, no refresh hook is
            // set and FillInvoiceTable returns at once.
            InvoiceTreeGrid = Host[TreeGridName] as TreeGrid;

            if (InvoiceTreeGrid != null)
            {
                InvoiceTreeGrid.DataRefreshed += InvoiceTreeGrid_DataRefreshed;
            }
        }

        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender == InvoiceTreeGrid)
            {
                if (e is TreeGrid.BeforeEditCell beforeEditCell)
                {
                    // Marking the event handled lets the edit property set below decide the editor
                    // for the cell.
                    beforeEditCell.Handled = true;

                    if (InvoiceTreeGrid.InnerTable.GetValueAsBoolean(beforeEditCell.RowIndex, DifferentialInvoiceExistsColumnName))
                    {
                        // A null edit property leaves the cell without an editor, so the row keeps
                        // the selection it was loaded with.
                        beforeEditCell.EditProperty = null;
                    }
                    else
                    {
                        beforeEditCell.EditProperty = IsSelectedProperty;

                        // The shared property still holds the last edited row's value, so it is
                        // reset from this row before the editor opens.
                        IsSelectedProperty.Value = InvoiceTreeGrid.InnerTable.GetValueAsBoolean(beforeEditCell.RowIndex, IsSelectedColumnName);
                    }
                }

                if (e is TreeGrid.BeforeStopEdit beforeStopEdit)
                {
                    beforeStopEdit.Handled = true;

                    beforeStopEdit.EditProperty = null;

                    var invoiceId = InvoiceTreeGrid.InnerTable.GetValueAsInt64(beforeStopEdit.RowIndex, InvoiceIdColumnName);

                    // Single throws when no model or more than one model has this id, so adding
                    // the same invoice id twice breaks editing of those rows.
                    Models.Where(m => m.InvoiceId == invoiceId).Single().IsSelected = IsSelectedProperty.ValueAsBoolean;

                    // Writing the value back keeps the row's checkbox in step with the model it
                    // came from.
                    InvoiceTreeGrid.InnerTable.SetValue(beforeStopEdit.RowIndex, IsSelectedColumnName, IsSelectedProperty.ValueAsBoolean);                    
                }
            }
        }

        #endregion Protected Methods

        #region Private Methods

        private void InvoiceTreeGrid_DataRefreshed(TreeGrid sender)
        {
            FillInvoiceTable();
        }

        private void FillInvoiceTable()
        {
            if (InvoiceTreeGrid == null)
            {
                return;
            }

            if (IsModelLoadedInTreeGrid)
            {
                return;
            }

            Table table = InvoiceTreeGrid.InnerTable;

            int rowIndex = 0;

            foreach (InvoicePeriodModel model in Models)
            {
                // rowIndex assumes the table starts empty; with three models the new rows are 0, 1
                // and 2.
                table.Rows.Add(1);

                table.SetValue(rowIndex, IsSelectedColumnName, model.IsSelected);
                table.SetValue(rowIndex, DifferentialInvoiceExistsColumnName, model.DifferenceInvoiceExists);
                table.SetValue(rowIndex, InvoiceDatePeriodStartColumnName, model.DatePeriodStart);
                table.SetValue(rowIndex, InvoiceDatePeriodEndColumnName, model.DatePeriodEnd);
                table.SetValue(rowIndex, DifferenceAmountColumnName, model.DifferenceAmount);
                table.SetValue(rowIndex, InvoiceIdColumnName, model.InvoiceId);
                // Every row gets the same invoice business object id; the row's own invoice is
                // identified by the invoice id column.
                table.SetValue(rowIndex, InvoiceBoidColumnName, Constants.Sales.Objects.Invoice.Id);

                rowIndex++;
            }

            IsModelLoadedInTreeGrid = true;

            // If this local refresh raises DataRefreshed again, the flag set above makes
            // FillInvoiceTable return early.
            InvoiceTreeGrid.RefreshDataLocal();
        }

        #endregion Private Methods

        private class InvoicePeriodModel
        {
            public bool IsSelected { get; set; }
            public bool DifferenceInvoiceExists { get; set; }
            public long InvoiceId { get; set; }
            public DateTime DatePeriodStart { get; set; }
            public DateTime DatePeriodEnd { get; set; }
            public decimal DifferenceAmount { get; set; }
        }
    }
}
