/*
 * Shows calculated service occurrences for a set of maintenance objects within a date range, next
 * to those already generated. It also creates service orders for the missing ones the user ticks.
 * Object IDs come in through AddMaintenanceObjectIds. Changing the dates or the missing-only
 * filter refreshes the grid, and the grid's DataRefreshed event reloads the data through LoadData.
 * LoadData clears the grid table, fetches scheduled and existing occurrences, and fills rows in
 * AddDataToGrid. GenerateMissingOccurrences turns ticked rows without an occurrence ID into
 * service orders in a background process and then reloads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Convert = System.Convert;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
	public class ServiceOccurrenceValidationWizard : BusinessItem
	{
		private const string StartDatePropertyName = @"Runtime_DateStart";
		private const string EndDatePropertyName = @"Runtime_DateEnd";
		private const string ShowOnlyMissingOccurrencesPropertyName = @"Runtime_ShowOnlyMissingOccurrences";
		private const string EditIsCheckedPropertyName = @"Runtime_EditIsChecked";

		private const string ServiceOccurrencesGridName = @"TGServiceOccurrences";

		/// <summary>
		/// Only these filters trigger a grid refresh. EditIsChecked is left out, so ticking a row
		/// does not start a reload that rebuilds every row.
		/// </summary>
		private static readonly HashSet<string> DataFilterPropertyNames = new HashSet<string>()
		{
			StartDatePropertyName,
			EndDatePropertyName,
			ShowOnlyMissingOccurrencesPropertyName
		};

		/// <summary>
		/// Stays null until OnLayoutComplete looks the grid up in the host.
		/// </summary>
		private TreeGrid treeGridServiceOccurrences;
		/// <summary>
		/// Filled by AddMaintenanceObjectIds. Duplicates are kept, and the list goes unchanged to
		/// both service queries.
		/// </summary>
		private List<long> maintenanceObjectIds = new List<long>();
		/// <summary>
		/// Set while LoadData runs, so that a DataRefreshed raised during the load does not start a
		/// second, overlapping load.
		/// </summary>
		private bool inRefreshingData;

		/// <summary>
		/// Date drops any time part, so both ends of the range are whole days.
		/// </summary>
		private DateTime StartDate => Properties[StartDatePropertyName].ValueAsDateTime.Date;
		private DateTime EndDate => Properties[EndDatePropertyName].ValueAsDateTime.Date;
		private bool ShowOnlyMissingOccurrences => Properties[ShowOnlyMissingOccurrencesPropertyName].ValueAsBoolean;
		private BusinessProperty IsCheckedProperty => Properties[EditIsCheckedPropertyName];

		protected override void OnCreate()
		{
			base.OnCreate();

			Properties.Add(StartDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0).Value = DateTime.Today;
			// The default range runs from today to today plus the registry's
			// ScheduleServiceMaxDays.
			Properties.Add(EndDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0).Value = DateTime.Today.AddDays(Nortavex.Business.Constants.CustomerServices.Registry.ScheduleServiceMaxDays.Value);
			Properties.Add(ShowOnlyMissingOccurrencesPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(EditIsCheckedPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
		}

		protected override void OnLayoutComplete()
		{
			base.OnLayoutComplete();

			treeGridServiceOccurrences = Host[ServiceOccurrencesGridName] as TreeGrid;

			treeGridServiceOccurrences.DataRefreshed += TreeGridServiceOccurrences_DataRefreshed;
		}

		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			// The null check covers property changes made before OnLayoutComplete, such as the
			// default values set in OnCreate.
			if (DataFilterPropertyNames.Contains(sender.Name) && treeGridServiceOccurrences != null)
			{
				treeGridServiceOccurrences.RefreshData();
			}
		}

		private async void TreeGridServiceOccurrences_DataRefreshed(TreeGrid sender)
		{
			if (inRefreshingData)
			{
				return;
			}

			try
			{
				inRefreshingData = true;
				await LoadData();
			}
			finally
			{
				inRefreshingData = false;
			}
		}

		protected override void OnControlEvent(Control sender, ControlEventArg e)
		{
			base.OnControlEvent(sender, e);

			if (sender == treeGridServiceOccurrences)
			{
				if (e is TreeGrid.BeforeEditCell beforeEditCell)
				{
					beforeEditCell.Handled = true;

					// Rows that already have an occurrence ID get no edit property, so only
					// missing occurrences can be ticked. Those rows share one IsChecked property
					// as their editor, loaded with the row's current value.
					if (treeGridServiceOccurrences.InnerTable.GetValueAsInt64(beforeEditCell.RowIndex, @"MaintenanceServiceOccurrence_ID") != 0)
					{
						beforeEditCell.EditProperty = null;
					}
					else
					{
						beforeEditCell.EditProperty = IsCheckedProperty;
						IsCheckedProperty.Value = treeGridServiceOccurrences.InnerTable.GetValueAsBoolean(beforeEditCell.RowIndex, @"IsChecked");
					}
				}
				else if (e is TreeGrid.BeforeStopEdit beforeStopEdit)
				{
					// Writes the shared property's value back into the row's IsChecked column,
					// which GenerateMissingOccurrences reads later.
					beforeStopEdit.Handled = true;
					beforeStopEdit.EditProperty = null;
					treeGridServiceOccurrences.InnerTable.SetValue(beforeStopEdit.RowIndex, @"IsChecked", IsCheckedProperty.ValueAsBoolean);
				}
			}
		}

		public void AddMaintenanceObjectIds(IEnumerable<long> ids)
		{
			maintenanceObjectIds.AddRange(ids);
		}

		[CallableAction(CallableActionMode.None)]
		public async void GenerateMissingOccurrences()
		{
			// Takes rows that are ticked and have no occurrence ID. Each row's object, assignment,
			// service, calculated date and index are copied into a ServiceOccurrenceData.
			var serviceOccurrences = treeGridServiceOccurrences.InnerTable.GetTableRows()
				.Where(r => Convert.ToBoolean(r[@"IsChecked"]) && Convert.ToInt64(r[@"MaintenanceServiceOccurrence_ID"]) == 0)
				.Select(r => new ServiceOccurrenceData()
				{
					ServiceTargetId = Convert.ToInt64(r[@"MaintenanceObject_ID"]),
					ServiceAssignmentId = Convert.ToInt64(r[@"MaintenanceObjectService_ID"]),
					ServiceId = Convert.ToInt64(r[@"MaintenanceService_ID"]),
					Date = Convert.ToDateTime(r[@"CalculatedDate"]),
					Index = Convert.ToInt32(r[@"MaintenanceServiceOccurrence_Index"])
				}).ToList();

			var generator = ContainerFactory.GetItem<IMaintenanceServiceGenerator>();

			this.ExecuteAsBackgroundProcess<IInteractive>(new Nortavex.BW2Client.Extensions.BackgroundProcessSettings()
			{
				IsAutoDispose = true,
				IsAllowCancel = true,
				KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed | BackgroundProcessKeepOpenOptions.KeepOpenCompletedSuccess
			}, (backgroundProcess, i) =>
			{
				// Progress is reported after each order as processed out of total. Cancellation is
				// checked only after an item, so the current order is always finished first.
				var count = serviceOccurrences.Count();
				var processCount = 0;

				foreach (var serviceOccurrence in serviceOccurrences)
				{
					generator.CreateServiceOrder(serviceOccurrence);

					processCount++;

					backgroundProcess.OnProgressChanged(new Nortavex.ProgressEventArgs(processCount, count, string.Empty));

					if (backgroundProcess.CancellationToken.IsCancellationRequested)
					{
						break;
					}
				}
			});

			// Reloads so that the grid reflects what the generator created.
			await LoadData();
		}

		private async Task LoadData()
		{
			// Rows are cleared before the queries start, so the grid stays empty while they run.
			var tableForGrid = treeGridServiceOccurrences.InnerTable;

			tableForGrid.DeleteAllRows();

			var service = new ServiceOccurrenceValidationService(Portal);

			await ExecuteAsInteractiveAsync<IInteractive>(async i =>
			{
				// Both lists cover the same object IDs and date range; AddDataToGrid pairs them
				// up.
				var occurrences = await service.CalculateOccurrences(maintenanceObjectIds, StartDate, EndDate);
				var existingOccurrences = await service.LoadExistingOccurrences(maintenanceObjectIds, StartDate, EndDate);

				AddDataToGrid(tableForGrid, occurrences, existingOccurrences);
			});

			treeGridServiceOccurrences.RefreshDataLocal();
		}

		private void AddDataToGrid(Table tableForGrid, IEnumerable<ScheduledOccurrence> occurrences, IEnumerable<GeneratedOccurrence> existingOccurrences)
		{
			// rowIndex counts only rows actually added, because skipped occurrences get no row.
			// Example: with missing-only on, an existing first occurrence is skipped and the
			// second lands in row 0.
			var rowIndex = 0;

			foreach (var occurrence in occurrences)
			{
				// An existing occurrence matches on assignment ID and index, not on date. So a
				// generated occurrence with a different date still counts as present. The search
				// is linear for each occurrence.
				var existingOccurrence = existingOccurrences
					.Where(x => x.MaintenanceObjectServiceId == occurrence.ServiceOccurrence.ServiceAssignmentId && x.Index == occurrence.ServiceOccurrence.Index)
					.FirstOrDefault();

				if (ShowOnlyMissingOccurrences && existingOccurrence != null)
				{
					continue;
				}

				tableForGrid.Rows.Add(1);

				// The stored date, occurrence ID and service order are filled only for matched
				// rows. Missing rows carry just the calculated values set below.
				if (existingOccurrence != null)
				{
					tableForGrid.SetValue(rowIndex, @"MaintenanceServiceOccurrence_Date", existingOccurrence.Date);
					tableForGrid.SetValue(rowIndex, @"MaintenanceServiceOccurrence_ID", existingOccurrence.Id);
					tableForGrid.SetValue(rowIndex, @"MaintenanceServiceOccurrence_Case_ID", existingOccurrence.ServiceOrderId);
				}

				tableForGrid.SetValue(rowIndex, @"MaintenanceServiceOccurrence_BOID", Constants.CustomerServices.Objects.MaintenanceServiceOccurrence.Id);
				tableForGrid.SetValue(rowIndex, @"MaintenanceObject_ID", occurrence.ServiceOccurrence.ServiceTargetId);
				tableForGrid.SetValue(rowIndex, @"MaintenanceObjectService_ID", occurrence.ServiceOccurrence.ServiceAssignmentId);
				tableForGrid.SetValue(rowIndex, @"MaintenanceService_ID", occurrence.ServiceOccurrence.ServiceId);
				tableForGrid.SetValue(rowIndex, @"MaintenanceObjectService_RecurrencePattern_Dimension_ID", occurrence.RecurrencePatternId);
				tableForGrid.SetValue(rowIndex, @"MaintenanceServiceOccurrence_Index", occurrence.ServiceOccurrence.Index);
				tableForGrid.SetValue(rowIndex, @"CalculatedDate", occurrence.ServiceOccurrence.Date);

				rowIndex++;
			}
		}
	}
}
