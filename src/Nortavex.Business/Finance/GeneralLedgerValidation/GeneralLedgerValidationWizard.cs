/*
 * Drives the general-ledger validation wizard. The user picks a company, a chart of accounts and a
 * date range, ticks steps in one tree grid and runs them, and the results land in a second grid.
 * All IGeneralLedgerValidationStep implementations come from the container, and those applicable
 * to the current dates are listed. A step's Id ties together its grid rows, the selection and the
 * stored result. Results are kept in validationResults so that opening a result row can call the
 * step's ShowDetails action. Field values and the step selection are saved on hide and restored
 * after layout and after each reload of the step list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Organization.Objects;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class GeneralLedgerValidationWizard : BusinessSuiteBase
    {
        private const string StartDateProperty = "Runtime_StartDate";
        private const string EndDateProperty = "Runtime_EndDate";
        private const string CompanyIdProperty = "Runtime_Company_ID";
        private const string ChartOfAccountIdProperty = "Runtime_ChartOfAccount_ID";

        /// <summary>
        /// Resolved once per wizard instance at field initialisation; the enumeration order decides
        /// the row order in the step grid.
        /// </summary>
        private readonly IEnumerable<IGeneralLedgerValidationStep> generalLedgerValidationSteps =
            ContainerFactory.GetItem<IEnumerable<IGeneralLedgerValidationStep>>();

        private TreeGrid validationStepsTreeGreed;
        private TreeGrid validationResultTreeGreed;
        /// <summary>
        /// Maps a step Id to its latest result; a run overwrites entries but never removes them, so
        /// a step left out of a later run keeps its older result.
        /// </summary>
        private Dictionary<long, GeneralLedgerValidationStepResult> validationResults = new Dictionary<long, GeneralLedgerValidationStepResult>();

        protected override void OnCreate()
        {
            base.OnCreate();
            Properties.Add(StartDateProperty, BusinessProperty.BusinessPropertyDataTypeEnum.tDate);
            Properties.Add(EndDateProperty, BusinessProperty.BusinessPropertyDataTypeEnum.tDate);
            var companyId = Properties.Add(CompanyIdProperty, BusinessProperty.BusinessPropertyDataTypeEnum.tID);
            companyId.BrowseGUID = Company.Guid;
            // Company lookups browse the Company object and are checked against this SQL template.
            companyId.UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}]";
            Properties.Add(ChartOfAccountIdProperty, BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = Constants.Finance.Objects.ChartOfAccounts.Guid;
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            // Both grids are found by their layout names; the fields stay null until this runs,
            // which is why OnControlEvent reads the result grid's name with ?.
            validationStepsTreeGreed = Host["TGValidationSteps"] as TreeGrid;
            validationResultTreeGreed = Host["TGStepResult"] as TreeGrid;
            validationStepsTreeGreed.DataRefreshed += StepsTreeGreed_DataRefreshed;
            // Runs after the grids are assigned, so if restoring the dates raises
            // OnPropertyChanged, the step grid it reads already exists.
            LoadUserSettings();
        }

        /// <summary>
        /// Re-entrancy guard, set while LoadData runs, so a DataRefreshed raised during that
        /// reload, for example by RefreshDataLocal, returns at once instead of recursing.
        /// </summary>
        private bool inRefreshingData = false;

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            // A date change rebuilds the step list because IsApplicable takes the dates. The
            // column check waits until the grid has its layout, and clearing the flag keeps the
            // reload from being skipped.
            if (sender.Name == StartDateProperty)
            {
                if (validationStepsTreeGreed.InnerTable.Columns.Count > 0)
                {
                    inRefreshingData = false;
                    StepsTreeGreed_DataRefreshed(validationStepsTreeGreed);
                }
            }

            if (sender.Name == EndDateProperty)
            {
                if (validationStepsTreeGreed.InnerTable.Columns.Count > 0)
                {
                    inRefreshingData = false;
                    StepsTreeGreed_DataRefreshed(validationStepsTreeGreed);
                }
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            if (sender.Name == "StartRunnerButton" && e.Name == "Click")
            {
                // Throws on the first property without data, so no step runs with a missing
                // company, chart or date.
                CheckingRequieredProperties();

                var selectedStepIds = validationStepsTreeGreed.GetSelectedIDs();
                var resultTable = validationResultTreeGreed.InnerTable;
                resultTable.DeleteAllRows();
                // The result table was emptied above and gains one row per pass, so index i is
                // always the row just added.
                for (int i = 0; i < selectedStepIds.Length; i++)
                {
                    // Single throws when no step or more than one step has the selected Id, so
                    // step Ids must be unique.
                    var step = generalLedgerValidationSteps.Single(c => c.Id == selectedStepIds[i]);
                    var result = step.ExecuteStep(Properties[CompanyIdProperty].ValueAsInt64,
                        Properties[ChartOfAccountIdProperty].ValueAsInt64,
                        Properties[StartDateProperty].ValueAsDateTime,
                        Properties[EndDateProperty].ValueAsDateTime, this);

                    // Stored by Id so that the OpenItem branch below can find the result again
                    // from the selected row.
                    validationResults[step.Id] = result;

                    resultTable.Rows.Add();
                    resultTable.SetValue(i, "ValidationStep_ID", step.Id);
                    resultTable.SetValue(i, "ValidationStep_Key",
                        Portal.Translation.GetFieldCurrentCaption(step.StepCaptionTranslationKey, null));
                    resultTable.SetValue(i, "ValidationStep_Result", result.Status.ToString());
                    resultTable.SetValue(i, "ValidationStep_Message", result.Message);

                    // Called inside the loop, so the grid is refreshed after each step rather than
                    // once at the end.
                    validationResultTreeGreed.RefreshDataLocal();
                }
            }

            var currentResultTreeId = validationResultTreeGreed?.Name;
            // Opening a result row runs that step's stored drill-down; results with Ok status
            // carry no ShowDetails here, so for them nothing opens.
            if (sender.Name == currentResultTreeId && e.Name == "MenuItem.OpenItem")
            {
                var selectedItem = validationResultTreeGreed.SelectedItemID;
                validationResults[selectedItem].ShowDetails?.Invoke();
                e.Handled = true;
            }
            
            // Every event, handled or not, still reaches the base class.
            base.OnControlEvent(sender, e);
        }

        protected override void OnHide()
        {
            base.OnHide();
            // Settings are written only here, so the next start restores the values that were
            // present when the wizard was last hidden.
            SaveUserSettings();
        }

        private void CheckingRequieredProperties()
        {
            foreach (BusinessProperty bp in Properties.GetProperties())
            {
                if (bp.IsDataMissing)
                {
                    Control btn = bp.FindControl();
                    throw new BW2DataMissingException(bp, btn);
                }
            }
        }

        private void SaveUserSettings()
        {
            UserSettings.SetValue(CompanyIdProperty, Properties[CompanyIdProperty].ValueAsInt64);
            UserSettings.SetValue(ChartOfAccountIdProperty, Properties[ChartOfAccountIdProperty].ValueAsInt64);
            UserSettings.SetValue(StartDateProperty, Properties[StartDateProperty].ValueAsDateTime);
            UserSettings.SetValue(EndDateProperty, Properties[EndDateProperty].ValueAsDateTime);
            // Selected step Ids are stored as a one-column table, one row per Id.
            var table = new Table();
            table.Columns.Add("StepId", DataTypeEnum.tString);
            var ids = validationStepsTreeGreed.GetSelectedIDs();
            for (int i = 0; i < ids.Length; i++)
            {
                table.Rows.Add();
                table.SetValue(i, "StepId", ids[i]);
            }

            UserSettings.SetValue("SelectedStepsIds", table);
        }

        private void LoadUserSettings()
        {
            // Each value is restored only when it was saved earlier; otherwise the property keeps
            // its default.
            if (UserSettings.KeyExists(CompanyIdProperty))
            {
                Properties[CompanyIdProperty].Value = UserSettings.GetLong(CompanyIdProperty);
            }

            if (UserSettings.KeyExists(ChartOfAccountIdProperty))
            {
                Properties[ChartOfAccountIdProperty].Value = UserSettings.GetLong(ChartOfAccountIdProperty);
            }

            if (UserSettings.KeyExists(StartDateProperty))
            {
                Properties[StartDateProperty].Value = UserSettings.GetDate(StartDateProperty);
            }

            if (UserSettings.KeyExists(EndDateProperty))
            {
                Properties[EndDateProperty].Value = UserSettings.GetDate(EndDateProperty);
            }
        }

        /// <summary>
        /// Called at the end of every LoadData, so each reload reapplies the selection saved at the
        /// last hide, not picks made since.
        /// </summary>
        private void LoadUserSettingSelectedStep()
        {
            if (UserSettings.KeyExists("SelectedStepsIds"))
            {
                var selectedIds = UserSettings.GetTable("SelectedStepsIds").GetTableRows()
                    .Select(c => c.AsInt64("StepId")).ToArray();
                validationStepsTreeGreed.SetSelection(selectedIds);
            }
        }

        /// <summary>
        /// Entered both as the DataRefreshed handler and directly from OnPropertyChanged; the
        /// finally block clears the guard even if LoadData throws, so later refreshes still run.
        /// </summary>
        private void StepsTreeGreed_DataRefreshed(TreeGrid sender)
        {
            if (inRefreshingData)
            {
                return;
            }

            try
            {
                inRefreshingData = true;
                LoadData();
            }
            finally
            {
                inRefreshingData = false;
            }
        }

        /// <summary>
        /// Clears the step grid, then adds one row per step whose IsApplicable accepts the current
        /// dates; DocumentTransferValidator and ExchangeRateBalanceValidator accept any range.
        /// </summary>
        private void LoadData()
        {
            var documentTable = validationStepsTreeGreed.InnerTable;
            documentTable.DeleteAllRows();
            foreach (var step in generalLedgerValidationSteps
                .Where(c => c.IsApplicable(Properties[StartDateProperty].ValueAsDateTime,
                    Properties[EndDateProperty].ValueAsDateTime)))
            {
                AddStepToGrid(documentTable, step);
            }

            validationStepsTreeGreed.RefreshDataLocal();
            LoadUserSettingSelectedStep();
        }

        private void AddStepToGrid(Table documentTable, IGeneralLedgerValidationStep step)
        {
            // RowCount is read before the row is added, so the index points at the new row;
            // caption and description are translated from the step's keys.
            int newRowIndex = documentTable.RowCount;
            documentTable.Rows.Add();
            documentTable.SetValue(newRowIndex, "ValidationStep_ID", step.Id);
            documentTable.SetValue(newRowIndex, "ValidationStep_Key",
                Portal.Translation.GetFieldCurrentCaption(step.StepCaptionTranslationKey, null));
            documentTable.SetValue(newRowIndex, "ValidationStep_Description",
                Portal.Translation.GetFieldCurrentCaption(step.DescriptionTranslationKey, null));
        }
    }
}
