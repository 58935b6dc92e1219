/*
 * Form item that collects an export date range and lists of teams and employees, then writes
 * appointments to an .ics path the user picks. OnCreate adds the runtime date properties, OnLayout
 * hooks the list controls' add and remove events, and OnClose unhooks them. Adding to a list opens
 * a multi-select browse that hides ids already listed. ExportAppointments checks the input,
 * resolves ICalendarExporter from the container, and reports either the exported count or a
 * failure message.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class ExportWizard : BusinessItem
	{
		private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		private const string DateStartPropertyName = "Runtime_DateStart";
		private const string DateEndPropertyName = "Runtime_DateEnd";
		private const string PersonnelsPropertyName = "ListPersonnels";
		private const string TeamsPropertyName = "ListTeams";

		private DateTime DateStart => Properties[DateStartPropertyName].ValueAsDateTime;

		private DateTime DateEnd => Properties[DateEndPropertyName].ValueAsDateTime;

		/// <summary>
		/// Lazy: each enumeration re-reads the list control's keys, including every enumeration the
		/// exporter makes through the settings.
		/// </summary>
		private IEnumerable<long> PersonnelIds => GetListItemIds(Host[PersonnelsPropertyName] as List);

		private IEnumerable<long> TeamIds => GetListItemIds(Host[TeamsPropertyName] as List);

		/// <summary>
		/// Set in OnLayout and kept so that OnClose can unhook the same handlers.
		/// </summary>
		private List listTeams;

		private List listPersonnels;

		protected override void OnCreate()
		{
			base.OnCreate();
			Properties.Add(DateStartPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(DateEndPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
		}

		protected override void OnLayout()
		{
			base.OnLayout();

			listTeams = Host[TeamsPropertyName] as List;
			listTeams.OnAddItem += ListTeamsControl_OnAddItem;
			listTeams.AfterRemoveItem += ListTeamsControl_AfterRemoveItem;

			listPersonnels = Host[PersonnelsPropertyName] as List;
			listPersonnels.OnAddItem += ListPersonnelsControl_OnAddItem;
			listPersonnels.AfterRemoveItem += ListPersonnelsControl_AfterRemoveItem;
		}

		protected override void OnClose(ref bool cancel)
		{
			base.OnClose(ref cancel);

			// Handlers are removed only when the close goes ahead; a cancelled close keeps the
			// form and its event wiring live.
			if (cancel == false)
			{
				if (listTeams != null)
				{
					listTeams.OnAddItem -= ListTeamsControl_OnAddItem;
					listTeams.AfterRemoveItem -= ListTeamsControl_AfterRemoveItem;
				}

				if (listPersonnels != null)
				{
					listPersonnels.OnAddItem -= ListPersonnelsControl_OnAddItem;
					listPersonnels.AfterRemoveItem -= ListPersonnelsControl_AfterRemoveItem; 
				}
			}
		}

		private void ListTeamsControl_OnAddItem(ref ListItem item)
		{
			BrowseForListItems(listTeams,
				listedIds =>
				{
					var button = default(MessageBoxButton);
					// Already listed ids are excluded. With ids 3 and 4 listed, the filter reads
					// Team_ID NOT IN (0, 3, 4), and the leading 0 keeps the filter valid for an
					// empty list.
					return BrowseMultiSelect(Constants.Organization.Objects.Team.Guid, "Team_ID NOT IN (" + string.Join(", ", new[] { 0L }.Concat(listedIds)) + ")", null, ref button, null);
				});
		}

		private void ListTeamsControl_AfterRemoveItem(ListItem item)
		{
			// Reselects the first remaining entry, if any, after a removal.
			SelectFirst(listTeams);
		}

		private void ListPersonnelsControl_OnAddItem(ref ListItem item)
		{
			BrowseForListItems(listPersonnels,
				listedIds =>
				{
					var button = default(MessageBoxButton);
					return BrowseMultiSelect(Constants.Organization.Objects.Employee.Guid, "Personnel_ID NOT IN (" + string.Join(", ", new[] { 0L }.Concat(listedIds)) + ")", null, ref button, null);
				});
		}

		private void ListPersonnelsControl_AfterRemoveItem(ListItem item)
		{
			SelectFirst(listPersonnels);
		}

		/// <summary>
		/// Collects the current keys and passes them to the browse callback. Each returned id is
		/// appended with its cached display text, then the control refreshes; a null result adds
		/// nothing.
		/// </summary>
		private void BrowseForListItems(List l, Func<IEnumerable<long>, IEnumerable<long>> browse)
		{
			var items = l.abf;
			var listedIds = new List<long>();

			for (var i = 0; i <= items.Count - 1; i++)
			{
				listedIds.Add(Convert.ToInt64(items[i].Key));
			}

			var browsedIds = browse.Invoke(listedIds);
			if (browsedIds != null)
			{
				foreach (var newlyAddedId in browsedIds)
				{
					items.Add(newlyAddedId, Portal.Cache.GetItemTextMedium(newlyAddedId));
				}
			}
			
			l.Refresh();
		}

		private void SelectFirst(List l)
		{
			if (l.abf.Count > 0)
			{
				l.abf[0].Selected = true;
			}
		}

		public void ExportAppointments()
		{
			// Checks run in this order, and each stops with its own message: missing date, end
			// before start, then no team and no employee.
			if (DateStart == default(DateTime) || DateEnd == default(DateTime))
			{
				MsgBox("StartOrEndDateIsEmpty", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
				return;
			}

			if (DateStart > DateEnd)
			{
				MsgBox("EndDateEarlierThanStartDate", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
				return;
			}

			if (!TeamIds.Any() && !PersonnelIds.Any())
			{
				MsgBox("PersonnelAndTeamAreEmpty", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
				return;
			}

			// Cancelling the save dialog yields an empty path and ends the export without a
			// message.
			var filePath = FileDialog.SaveAsDialog("Calendar Export", "", "", "(*.ics)|*.ics");
			if (string.IsNullOrEmpty(filePath))
			{
				return;
			}

			try
			{
				var calendarExporter = ContainerFactory.GetItem<ICalendarExporter>();
				var result = calendarExporter.Export(new CalendarExportSettings
				{
					DateStart = DateStart,
					DateEnd = DateEnd,
					Personnels = PersonnelIds,
					Teams = TeamIds
				}, filePath);

				Trace.Information0($"{result} activities are exported.");

				var successfulAppointmentExport = new LocalizableMessage("SuccessfulAppointmentExport", "[{exported}] activities were exported in this file path: [{path}].");
				// The message shows the folder of the chosen path, not the file name; the exporter
				// writes each owner's file from that path.
				successfulAppointmentExport.SetString("path", Path.GetDirectoryName(filePath));
				successfulAppointmentExport.SetInt32("exported", result);
				this.MsgBox(LocalizableMessageTranslator.Translate(successfulAppointmentExport),
					"Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
			}
			catch (Exception ex)
			{
				// Any failure, including the exporter's argument checks, is logged with the
				// exception and shown as a generic error.
				TraceSourceExtensions.Error1(Trace, ex, "Failed to export calendar.");
				MsgBox("ExportAppointmentError", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
			}
		}

		private IEnumerable<long> GetListItemIds(List list)
		{
			for (int i = 0; i < list.abf.Count; i++)
			{
				yield return Convert.ToInt64(list.abf[i].Key);
			}
		}
	}
}
