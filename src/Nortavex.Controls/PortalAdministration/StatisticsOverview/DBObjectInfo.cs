namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
	using System.Drawing;

	/// <summary>
	/// Datenklasse mit Informationen zur Datenbankauslastung.
	/// </summary>
	public class DBObjectInfo
	{
		/// <summary>
		/// Benutzerbezeichnung.
		/// </summary>
		public string UserName { set; get; }

		/// <summary>
		/// Person id zum drillthrough.
		/// </summary>
		public long PersonId { set; get; }

		/// <summary>
		/// Typbeschreibung der verwendeten ressource.
		/// </summary>
		public string TypeName { set; get; }

		/// <summary>
		/// Vorschrift - Erlaubte Datenmenge.
		/// </summary>
		public decimal Quota { set; get; }

		/// <summary>
		/// Tatsächlich belegte Datenmenge.
		/// </summary>
		public decimal ActualSize { set; get; }

		/// <summary>
		/// Prozentwert. (Errechnet aus ActualSize und Quota).
		/// </summary>
		public string Data { set; get; }

		/// <summary>
		/// Bild zum Typ der verwendeten Ressource.
		/// </summary>
		public Image TypeImage { set; get; }
	}
}
