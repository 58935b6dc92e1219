/*
 * Tests the range export of employees' and teams' calendars after a fake login. The test starts a
 * portal and adds one employee and one team to its item cache through reflection on private
 * fields, since the exporter names its files from those cached values. An in-memory repository
 * returns every appointment whatever the settings, so the exporter must choose the appointments
 * for each file itself. The test checks the returned count, the file names and which summaries
 * land in each file.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.Calendar.Exporter;
using Nortavex.Connectivity.Calendar.Importer;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using Xunit;

namespace Nortavex.Connectivity.Calendar.Tests
{
	/// <summary>
	/// The export of employees' and teams' calendars for a date range, as the export wizard runs it, behind the
	/// login: the client's application and portal with the employee and team names in its item cache (what a
	/// login leaves, made by the test; the login and its licence check are not run).
	/// </summary>
	public class CalendarRangeExportTests : IDisposable
	{
		private const BindingFlags Flags = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		/// <summary>
		/// The test sets this field and Cached then reads it.
		/// </summary>
		private static Portal portal;
		/// <summary>
		/// Each test instance has its own folder, and Dispose deletes it with all its files.
		/// </summary>
		private readonly string folder = Path.Combine(Path.GetTempPath(), "calexport-" + Guid.NewGuid().ToString("N"));

		public void Dispose()
		{
			Directory.Delete(this.folder, true);
		}

		[Fact]
		public void Export_WritesOneFilePerEmployeeAndTeamAndCountsASharedAppointmentInBoth()
		{
			portal = LoggedInPortal.Begin();
			// Cached employee 5 supplies the first and last names used in that employee's file
			// name.
			Cached(9001, 5, "Personnel_Firstname", "Jane", "Personnel_Lastname", "Doe");
			Cached(9002, 7, "Team_Name", "Sales");
			Directory.CreateDirectory(this.folder);
			var day = new DateTime(2026, 3, 12, 9, 0, 0);
			// Own belongs to employee 5, Team to team 7, and Both to both of them. Other team
			// belongs to team 8, which is not selected, so it must not be exported.
			var items = new Repository
			{
				Item("Own", day, 5, 0), Item("Team", day.AddHours(2), 0, 7), Item("Both", day.AddHours(4), 5, 7), Item("Other team", day, 0, 8)
			};

			var exported = new CalendarExporter(items).Export(
				new CalendarExportSettings { DateStart = day.Date, DateEnd = day.Date, Personnels = new[] { 5L }, Teams = new[] { 7L } },
				Path.Combine(this.folder, "cal.ics"));

			// Four events are exported: Own and Both for the employee plus Team and Both for the
			// team. Both is counted once in each file.
			Assert.Equal(4, exported);
			// The given name cal.ics serves only as a base. Each file name adds "_Personnel_" with
			// the first and last name, or "_Team_" with the team name.
			Assert.Equal(new[] { "cal_Personnel_Jane_Doe.ics", "cal_Team_Sales.ics" }, Directory.GetFiles(this.folder).Select(Path.GetFileName).OrderBy(x => x));
			Assert.Equal(new[] { "Own", "Both" }, Summaries("cal_Personnel_Jane_Doe.ics"));
			Assert.Equal(new[] { "Team", "Both" }, Summaries("cal_Team_Sales.ics"));
		}

		private IEnumerable<string> Summaries(string file)
		{
			return new ICalParser().GetICalendar(Path.Combine(this.folder, file)).Events.Select(x => x.Summary).ToArray();
		}

		private static PortalCalendarItem Item(string subject, DateTime start, long personnelId, long teamId)
		{
			// Each appointment lasts one hour and uses its subject as its UID.
			var item = new PortalCalendarItem(subject, start, start.AddHours(1), "", subject);
			typeof(PortalCalendarItem).GetProperty("PersonnelId").SetValue(item, personnelId);
			typeof(PortalCalendarItem).GetProperty("TeamId").SetValue(item, teamId);
			return item;
		}

		private class Repository : List<PortalCalendarItem>, ICalendarRepository
		{
			/// <summary>
			/// The settings are ignored, so every appointment reaches the exporter.
			/// </summary>
			public IEnumerable<PortalCalendarItem> LoadPortalCalendarItems(CalendarExportSettings settings) => this;

			/// <summary>
			/// The export must not load single items, and any call here fails the test.
			/// </summary>
			public PortalCalendarItem LoadPortalCalendarItem(ItemUniqueId uniqueId) => throw new NotSupportedException();
		}

		/// <summary>An item in the portal's item cache, of a business object whose cached fields are the names given.</summary>
		private static void Cached(long boid, long id, params string[] nameValues)
		{
			// The arguments come in name, value pairs: ("Team_Name", "Sales") gives one cached
			// property named Team_Name holding "Sales".
			var infos = portal.ConfigurationInfo.BusinessObjectInfos;
			// The business object info is created without running a constructor, and its ID is
			// then set directly.
			var boi = (BusinessObjectInfo)FormatterServices.GetUninitializedObject(typeof(BusinessObjectInfo));
			LoggedInPortal.SetField(boi, "m_ID", boid);
			var propType = typeof(BusinessObjectInfo).GetNestedType("CachedPropertyInfo", Flags);
			var props = Array.CreateInstance(propType, nameValues.Length / 2);
			for (var i = 0; i < props.Length; i++)
				props.SetValue(FormatterServices.PopulateObjectMembers(Activator.CreateInstance(propType), new MemberInfo[] { propType.GetField("Name", Flags) }, new object[] { nameValues[i * 2] }), i);
			LoggedInPortal.SetField(boi, "m_CachedProperties", props);
			var items = (Array)LoggedInPortal.Field(infos, "m_Items");
			var grown = Array.CreateInstance(items.GetType().GetElementType(), items.Length + 1);
			Array.Copy(items, grown, items.Length);
			grown.SetValue(boi, items.Length);
			// The grown array holds the new info at its last index, and m_IDs maps the business
			// object ID to that index.
			LoggedInPortal.SetField(infos, "m_Items", grown);
			((Hashtable)LoggedInPortal.Field(infos, "m_IDs"))[boid] = items.Length;
			var itemType = typeof(Cache).GetNestedType("CacheItem", Flags);
			// The values are taken from the odd positions, in the same order as the property
			// names.
			var values = Enumerable.Range(0, nameValues.Length / 2).Select(i => nameValues[i * 2 + 1]).ToArray();
			var ci = FormatterServices.PopulateObjectMembers(Activator.CreateInstance(itemType),
				new[] { "ID", "BOID", "GUID", "Values" }.Select(n => (MemberInfo)itemType.GetField(n)).ToArray(),
				new object[] { id, boid, Guid.NewGuid().ToString(), values });
			((Hashtable)LoggedInPortal.Field(portal.Cache, "m_IDs"))[id] = ci;
		}
	}
}
