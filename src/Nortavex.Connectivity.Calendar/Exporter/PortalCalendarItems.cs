/*
 * Base for a group of calendar items that is exported to one .ics file per owner. Items are
 * collected through Add, and subclasses supply FilePath by passing an owner type and name to
 * GetFilePath.
 */
using System;
using System.Collections.Generic;
using System.IO;
using OblaTec.BW2Browser;
using Nortavex.Utils;

namespace Nortavex.Connectivity.Calendar.Exporter
{

	public abstract class PortalCalendarItems
	{
		protected Portal Portal
		{
			get { return Portal.CurrentInstance; }
		}
		private readonly List<PortalCalendarItem> calendarItems;

		public IEnumerable<PortalCalendarItem> CalendarItems
		{
			get { return this.calendarItems; }
		}

		public abstract string FilePath { get; }

		public string FilePathTemplate { get; private set; }

		public PortalCalendarItems(string filePathTemplate)
		{
			this.calendarItems = new List<PortalCalendarItem>();
			this.FilePathTemplate = filePathTemplate;
		}

		/// <summary>
		/// Joins the template's base name, owner type and owner name with underscores and adds .ics
		/// in the template's folder, dropping its own extension. For example, export/cal.ics with
		/// Team and Sales gives export/cal_Team_Sales.ics.
		/// </summary>
		protected string GetFilePath(string ownerTypeName, string ownerName)
		{
			var folder = Path.GetDirectoryName(this.FilePathTemplate);
			var fileName = Path.GetFileNameWithoutExtension(this.FilePathTemplate);
			const string Extension = ".ics";

			var newFileName = String.Join("_", new[]{ fileName, ownerTypeName, ownerName });
			newFileName = newFileName.ValidateFileName('_', false) + Extension;

			return Path.Combine(folder, newFileName);
		}

		public void Add(PortalCalendarItem calendarItem)
		{
			this.calendarItems.Add(calendarItem);
		}
	}
}
