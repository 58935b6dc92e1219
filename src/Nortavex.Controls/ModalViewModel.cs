/*
 * Data for a modal view: the item, its title, color and button captions, an optional check, and
 * the action run after OK.
 */
using System.Drawing;

namespace Nortavex.Controls
{
	public abstract class ModalViewModel<TLayout, TItem> where TLayout : ModalViewModelLayout
	{
		public TItem Item { get; set; }

		public TLayout Layout { get; set; }

		public System.Func<TItem, bool> ValidationFunc { get; set; }

		public System.Action<TItem> Action { get; set; }
	}
	
	public class ModalViewModelLayout
	{
		public string Title { get; set; }
				
		public Color BackColor { get; set; }
		
		public string OkCaption { get; set; }
		
		public string CancelCaption { get; set; }
	}
}
