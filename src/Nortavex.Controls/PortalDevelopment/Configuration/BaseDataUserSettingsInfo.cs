namespace Nortavex.Controls.PortalDevelopment.Configuration
{
	using System;

	/// <summary>
	/// Datenklasse für die Benutzerspezifische Einstellungen.
	/// </summary>
	[Serializable()]
	public class BaseDataUserSettingsInfo
	{
		/// <summary>
		/// Position des Einzelaufstellung des Splitcontainer 1.
		/// </summary>
		public int SplitterPosition { set; get; }
	}
}
