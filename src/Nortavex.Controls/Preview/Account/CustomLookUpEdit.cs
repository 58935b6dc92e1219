namespace Nortavex.Controls.Preview.Account
{
	using System.Windows.Forms;

	using DevExpress.XtraEditors;

	/// <summary>
	/// Eigenes LookUpEdit um das MousewhAhl-Event zu deaktivieren.
	/// </summary>
	internal class CustomLookUpEdit : LookUpEdit
	{
		/// <summary>
		/// The wheel is only passed on while the list is open, so scrolling a form over a closed
		/// drop-down never changes the selected value.
		/// </summary>
		protected override void OnMouseWheel(MouseEventArgs e)
		{
			// Abbrechen wenn die Auswahlliste nicht geöffnet ist.
			if (!this.PopupShowing)
				return;

			// With the list open, the base handling scrolls the list as usual.
			base.OnMouseWheel(e);
		}
	}
}
