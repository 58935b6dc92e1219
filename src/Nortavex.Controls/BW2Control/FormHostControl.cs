/*
 * Hosts a business item's form inside a WinForms user control. ShowItem builds the visual chain: a
 * picture box filling this control, a ControlContainer around it, and a FormHost set inside the
 * container's borders. It then wires resize and mouse-wheel forwarding and asks the item to show
 * itself in the host. Key events, including those pushed in through DoKeyUp and DoKeyDown, go to
 * FormHost.FocusControl unless the host's hotkey check handles them. GetControls depends on
 * ShowItem having run, because host is set only there.
 */
using System.Drawing;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls.BW2Control
{
    public class FormHostControl : System.Windows.Forms.UserControl
    {
      private FormHost host;
      private BusinessItem item;
      private ControlContainer container;

      public void DoKeyUp(System.Windows.Forms.KeyEventArgs args)
      {
            this.OnKeyUp(args);
      }

      public void DoKeyDown(System.Windows.Forms.KeyEventArgs args)
		{
			this.OnKeyDown(args);
      }

      protected void ShowItem(BusinessItem item)
      {
            this.item = item;

			BW2PictureBox picBox = this.GetPictureBox(item);
			container = new ControlContainer(picBox, null, item.Application);
            container.Draw3DBorder = false;
			container.SetExtItem(this.item);

            BusinessItem itm = null;
            host = new FormHost(container, ref itm);
            host.Position = new Point(container.LeftBorder, container.UpperBorder);
            // The host fills the client area minus the container borders. For example, a 400x300
            // client area with left and right borders of 2 and upper and lower borders of 3 gives
            // a 396x294 host at (2, 3).
            host.Size = new Size(container.Box.ClientSize.Width - container.LeftBorder - container.RightBorder, container.Box.ClientSize.Height - container.UpperBorder - container.LowerBorder);
            host.Anchor = new Anchor(true, true, true, true);
            container.Add(host);

            // With this handler the host's layout follows this control whenever it is resized.
            this.Resize += (s, e) => host.DoResize();
            this.MouseWheel += (s, e) => FormHost.MouseOverControlMouseWheel(s, e);
            this.item.Show(host);
        }

        protected System.Collections.Generic.ICollection<Control> GetControls()
        {
            return host.GetControls();
        }

        protected override void OnKeyUp(System.Windows.Forms.KeyEventArgs e)
        {
            base.OnKeyUp(e);

            // Keys.Menu is the Alt key on its own, and it is never forwarded to the focused
            // control.
            if (e.KeyCode == System.Windows.Forms.Keys.Menu)
                return;

            Control c = FormHost.FocusControl;
            if (c == null)
                return;
            if (FormHost.FocusControl.Container.Host == null)
                return;
            // The event is not forwarded when the FormHost itself holds focus.
            if (c is FormHost)
                return;

            // If the host treats the combination as a hotkey, the key is consumed there and does
            // not reach the focused control.
            if (FormHost.FocusControl.Container.Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt))
                return;
            FormHost.FocusControl.KeyUp((int)e.KeyCode, e.Control, e.Shift, e.Alt);
        }

        protected override void OnKeyDown(System.Windows.Forms.KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Unlike OnKeyUp, any exception raised while forwarding a key down is swallowed here.
            try
            {
                if (e.KeyCode == System.Windows.Forms.Keys.Menu)
                    return;

                Control c = FormHost.FocusControl;
                if (c == null)
                    return;
                if (FormHost.FocusControl.Container.Host == null)
                    return;
                if (c is FormHost)
                    return;

                if (FormHost.FocusControl.Container.Host.CheckHotKey(e.KeyCode, e.Control, e.Shift, e.Alt))
                    return;
                FormHost.FocusControl.KeyDown((int)e.KeyCode, e.Control, e.Shift, e.Alt);
            }
            catch
            { }

		}

		private BW2PictureBox GetPictureBox(BusinessItem item)
		{
			// Setting Parent places the picture box inside this control, and the Fill dock makes
			// it cover the whole control. Its background comes from the application's current
			// style.
			return new BW2PictureBox
			{
				Location = new Point(0, 0),
				TabStop = false,
				Dock = System.Windows.Forms.DockStyle.Fill,
				Parent = this,
				BackColor = item.Portal.Application.CurrentStyle.Colors.BaseColor
			};
		}

		protected override void Dispose(bool disposing)
      {
            // Teardown runs in a fixed order: the host chain is deactivated, then the host and the
            // container are disposed, and the item is closed last. Clearing item afterwards means
            // a repeated Dispose does not close it again.
            if (disposing)
            {
                this.host?.DeActivateChain();
                this.host?.Dispose();
                ((System.IDisposable)this.container)?.Dispose();
                if (item != null)
                  {
                        item.Close();
                        item = null;
                  }
            }
            base.Dispose(disposing);
        }
    }
}
