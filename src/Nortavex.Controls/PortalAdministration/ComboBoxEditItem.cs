namespace Nortavex.Controls.PortalAdministration
{
	/// <summary>
	/// Item für ComboBoxEdit.
	/// </summary>
	public class ComboBoxEditItem
	{
		/// <summary>
		/// Pairs a display text with a numeric key for a combo box entry.
		/// </summary>
		public ComboBoxEditItem(string text, long value)
		{
			Text = text;
			Value = value;
		}

		/// <summary>
		/// Anzeigetest in der Itemliste
		/// </summary>
		public string Text { set; get; }

		/// <summary>
		/// Zuordnungsvariable
		/// </summary>
		public long Value { set; get; }

		/// <summary>
		/// The combo box shows the result of ToString, so the item appears under its Text. A null
		/// Text shows an empty entry.
		/// </summary>
		public override string ToString()
		{
			return Text;
		}
	}
}
