/*
 * Writes iCalendar (.ics) files from portal appointments. The settings overload checks its inputs
 * and loads matching items through the repository. It then groups the items by employee or team id
 * into owner collections, writes each group to the file path that group supplies, and returns the
 * sum of the group sizes. The two single-item overloads wrap one loaded or constructed item. Every
 * overload ends in the private Export, which picks a strategy per item to add its event and then
 * serializes the calendar.
 */
using System;
using System.Collections.Generic;
using iCal.Serialization.iCalendar;
using iCal;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Business.CRM.Activity;
using Nortavex.ObjectModel;
using System.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class CalendarExporter : ICalendarExporter
	{
		private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");
		private readonly ICalendarRepository calendarRepository;

		public CalendarExporter(ICalendarRepository calendarRepository)
		{
			this.calendarRepository = calendarRepository;
		}

		public int Export(CalendarExportSettings settings, string filePath)
		{
			// An empty string also throws ArgumentNullException here, not only null.
			if (string.IsNullOrEmpty(filePath))
			{
				throw new ArgumentNullException(nameof(filePath));
			}

			// A bare file name has an empty directory part, which Directory.Exists reports as
			// missing, so it is rejected.
			if (!Directory.Exists(Path.GetDirectoryName(filePath)))
			{
				throw new ArgumentException($"Export directory {Path.GetDirectoryName(filePath)} does not exist");
			}

			// DateTime.MinValue is what an unset DateTime holds. Whether start comes before end is
			// not checked here; the wizard checks that before calling.
			if (settings.DateStart == DateTime.MinValue)
			{
				throw new ArgumentException("Filter start date is not defined.");
			}

			if (settings.DateEnd == DateTime.MinValue)
			{
				throw new ArgumentException("Filter end date is not defined.");
			}

			if (!settings.Personnels.Any() && !settings.Teams.Any())
			{
				throw new ArgumentException("Export requires either employee or team filter to be defined");
			}

			Trace.Information0("Export of calendar started.");

			// Keyed by employee or team id; each value collects the items for one output file.
			var calendarItemsCollection = new Dictionary<long, PortalCalendarItems>();

			foreach (var calendarItem in calendarRepository.LoadPortalCalendarItems(settings))
			{
				// The query's IN lists always contain 0, so rows with a zero employee or team id
				// can come back; the non-zero checks keep such ids from forming a group. An item
				// matching both a listed employee and a listed team is added to both groups.
				if (calendarItem.PersonnelId != 0 && settings.Personnels.Contains(calendarItem.PersonnelId))
				{
					GetOrCreateCalendarItems(calendarItemsCollection, calendarItem.PersonnelId, x => new PersonnelCalendarItems(x, filePath)).Add(calendarItem);
				}

				if (calendarItem.TeamId != 0 && settings.Teams.Contains(calendarItem.TeamId))
				{
					GetOrCreateCalendarItems(calendarItemsCollection, calendarItem.TeamId, x => new TeamCalendarItems(x, filePath)).Add(calendarItem);
				}
			}

			var result = 0;

			foreach (var calendarItems in calendarItemsCollection.Values)
			{
				// ToList fixes the count added to the result; an item placed in two groups is
				// counted once per group.
				var items = calendarItems.CalendarItems.ToList();
				var ownerFilePath = calendarItems.FilePath;

				// A null method leaves the calendar's METHOD unset in bulk files.
				Export(items, null, ownerFilePath);
				result += items.Count;

				Trace.Information0("iCal file " + Path.GetFileName(ownerFilePath) + " created in " + Path.GetDirectoryName(ownerFilePath) + ".");
			}

			Trace.Information0("Export of calendar finished.");
			return result;
		}

		public void Export(ItemUniqueId uniqueId, string method, string filePath)
		{
			var calendarItem = calendarRepository.LoadPortalCalendarItem(uniqueId);
			Export(new [] { calendarItem }, method, filePath);
		}
		
		public void Export(string subject, DateTime startDate, DateTime endDate, string location, string iCalUid, string method, string filePath)
		{
			var calendarItem = new PortalCalendarItem(subject, startDate, endDate, location, iCalUid);
			Export(new [] { calendarItem }, method, filePath);
		}

		/// <summary>
		/// Events are added in item order, method is set only when non-empty, and the calendar is
		/// then serialized to filePath.
		/// </summary>
		private void Export(IReadOnlyList<PortalCalendarItem> items, string method, string filePath)
		{
			var calendar = new iCalendar();

			foreach (var item in items)
			{
				SelectStrategy(item).Do(calendar, item);
			}

			if (!string.IsNullOrEmpty(method))
			{
				calendar.Method = method;
			}

			(new iCalendarSerializer()).Serialize(calendar, filePath);
		}

		private PortalCalendarItems GetOrCreateCalendarItems(Dictionary<long, PortalCalendarItems> calendarItems, long ownerId, Func<long, PortalCalendarItems> createCalendarItems)
		{
			if (calendarItems.ContainsKey(ownerId))
			{
				return calendarItems[ownerId];
			}

			var result = createCalendarItems(ownerId);
			calendarItems.Add(ownerId, result);

			return result;
		}

		private IStrategy SelectStrategy(PortalCalendarItem calendarItem)
		{
			// Any value other than true selects the full strategy.
			if (calendarItem.IsPrivate == true)
			{
				return new ExportPrivateAppointmentStrategy();
			}
			else
			{
				return new ExportAppointmentStrategy();
			}
		}
	}
}
