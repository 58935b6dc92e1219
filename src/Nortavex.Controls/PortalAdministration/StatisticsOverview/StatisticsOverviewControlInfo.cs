namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
	using System;
	using System.Collections.Generic;
	using System.Threading.Tasks;

	/// <summary>
	/// Datenklasse mit Informationen zu gleichzeitigen Benutzern.
	/// </summary>
	public class ConcurrentUserObject
	{
		/// <summary>
		/// Datum für das die Benutzeranzahl gilt.
		/// </summary>
		public DateTime Date { set; get; }

		/// <summary>
		/// Benutzeranzahl.
		/// </summary>
		public int Value { set; get; }
	}

	/// <summary>
	/// Entry for the period selection. Mode is the value passed to the load functions, and
	/// ItemCaption is the shown text.
	/// </summary>
	public class PeriodListItem
	{
		public PeriodMode Mode { set; get; }
		public string ItemCaption { set; get; }

		/// <summary>
		/// The list shows ItemCaption through ToString.
		/// </summary>
		public override string ToString()
		{
			return ItemCaption;
		}
	}

	/// <summary>
	/// Group titles for the three statistics areas: concurrent users, database usage and response
	/// times.
	/// </summary>
	public class StatisticsItemCaptions
	{
		public string ConcurrentGroupName { set; get; }

		public string DBInfoGroupName { set; get; }

		public string LatencyGroupName { set; get; }
	}

	/// <summary>
	/// Datenklasse für das StatistikUserControl.
	/// </summary>
	public class StatisticsViewInfo
	{
		/// <summary>
		/// Every load function returns a Task, so the control can fetch its data without blocking
		/// the user interface. The caller must set each function before the control loads data for
		/// it.
		/// </summary>
		public StatisticsItemCaptions StatisticsCaptions { set; get; }

		/// <summary>
		/// Funktion um Gleichzeitig angemeldete Benutzer zu ermitteln.
		/// </summary>
		public Func<PeriodMode, Task<ICollection<ConcurrentUserObject>>> ConcurrentUser_LoadDataFunc { set; get; }

		/// <summary>
		/// Funktion um die Datenbankauslastung zu ermitteln.
		/// </summary>
		public Func<long, Task<ICollection<DBObjectInfo>>> DBInfo_LoadDataFunc { set; get; }

		/// <summary>
		/// Funktion um die Antwortzeiten eines Benutzers zu ermitteln.
		/// Parameter: 0 - Zeitraum für den die Daten ermittelt werden.
		/// Parameter: 1 - Person-Id des Benutzers.
		/// </summary>
		public Func<PeriodMode, long, Task<ICollection<LatencyObject>>> Latency_LoadDataFunc { set; get; }

		/// <summary>
		/// Funktion um Benutzerliste zum filtern der antwortzeiten zu ermitteln.
		/// </summary>
		public Func<PeriodMode, Task<ICollection<ComboBoxEditItem>>> LatencyUserFilterFunc { set; get; }

		/// <summary>
		/// Funktion um Benutzerliste zum filtern der Belegten Datenmenge zu ermitteln.
		/// </summary>
		public Func<Task<ICollection<ComboBoxEditItem>>> DBInfoUserFilterList { set; get; }

		/// <summary>
		/// Aktion welche beim schließen der Änsicht ausgeführt wird.
		/// </summary>
		public Action OnCloseAction { set; get; }

		/// <summary>
		/// Periods offered for selection. The chosen Mode is passed to the concurrent-user,
		/// response-time and user-filter functions.
		/// </summary>
		public IList<PeriodListItem> PeriodListItems { set; get; }

		/// <summary>
		/// Aktion um Einstellungen zu speichern.
		/// </summary>
		public Action<StatisticsUserSettingsInfo> SaveWidgetSettingsAction { set; get; }

		/// <summary>
		/// Funktion um Einstellung zu ermitteln.
		/// </summary>
		public Func<StatisticsUserSettingsInfo> GetWidgetSettingsFunc { set; get; }

		/// <summary>
		/// Funktion um den Anzeigetext eines Privates Persondatensatz zu holen.
		/// </summary>
		public Func<Decimal, string> GetUserCaptionFunc { set; get; }

		/// <summary>
		/// Funktion um Gesamttext der Beschriftungen zu ermitteln.
		/// </summary>
		public Func<DBObjectInfo, string[]> GetTotalCaptionFunc { set; get; }

		/// <summary>
		/// Id zum anmeldeten Benutzers.
		/// </summary>
		public long CurrentUserId { set; get; }

		/// <summary>
		/// Formatangaben um den Datenverbrauch im Diagram darzustellen.
		/// Relevant für den Anzeige in tio., mio., mrd.EB
		/// </summary>
		public string DiskSpaceChartDisplayFormat { set; get; }
	}
}
