namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
	using System;

	/// <summary>
	/// Datenklasse um den Antwortzeitverlauf eines Benutzers zu ermitteln.
	/// </summary>
	public class LatencyObject
	{
		/// <summary>
		/// Bezeichnung des Benutzers.
		/// </summary>
		public string User { set; get; }

		/// <summary>
		/// Datum für dei auswertung.
		/// </summary>
		public System.Nullable<DateTime> Date { set; get; }

		/// <summary>
		/// Durchschnittliche Antwortzeit.
		/// </summary>
		public decimal Average { set; get; }

		/// <summary>
		/// Tatsächliche Abweichung vom Durchschnitt.
		/// </summary>
		public decimal Deviation { set; get; }

		/// <summary>
		/// Minimale Abweichung vom Durchschnitt.
		/// </summary>
		public decimal Minimum { set; get; }

		/// <summary>
		/// Maximale Abweichung vom Durchschnitt.
		/// </summary>
		public decimal Maximum { set; get; }
	}
}
