// Stand-in for DevExpress (no registry serves it): items of the rich edit control's context menu.
using System;
using System.Drawing;
using DevExpress.Utils.Menu;

namespace DevExpress.XtraRichEdit.Menu
{
	public class RichEditMenuItem : DXMenuItem
	{
		public RichEditMenuItem(string caption, EventHandler click, Image image = null)
			: base(caption, click)
		{
			Image = image;
		}
	}

	public class RichEditMenuCheckItem : DXMenuItem
	{
		public RichEditMenuCheckItem(string caption, bool isChecked, Image image, EventHandler click)
			: base(caption, click)
		{
			Checked = isChecked;
			Image = image;
		}

		public bool Checked { get; set; }
	}
}
