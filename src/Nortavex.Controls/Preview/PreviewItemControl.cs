/*
 * Holds one preview's content and waits to create it until first paint. The first OnPaint runs
 * OnBeforeShowAction, paints, then runs OnAfterShowAction; later paints only paint.
 */
using System;
using System.Windows.Forms;

namespace Nortavex.Controls.Preview
{
	public class PreviewItemControl : UserControl
	{
		public Control Control { get; private set; }

		/// <summary>
		/// A disposed control is ignored and Control keeps its earlier value.
		/// </summary>
		public void AddControl(Control control)
		{
			if (control.IsDisposed)
			{
				return;
			}

			Control = control;

			control.Dock = DockStyle.Fill;
			control.Visible = true;
			control.Parent = this;
		}

		public Action OnBeforeShowAction { get; set; }
		public Action OnAfterShowAction { get; set; }

		private bool isPainted;

		protected override void OnPaint(PaintEventArgs e)
		{
			if (isPainted)
			{
				base.OnPaint(e);
				return;
			}

			isPainted = true;

			OnBeforeShowAction?.Invoke();

			base.OnPaint(e);

			OnAfterShowAction?.Invoke();
		}
	}
}
