/*
 * Hosts a main control together with dockable preview panels run by a dock manager. Init moves the
 * given control inside this control, and Close hands it back to this control's parent. AddPreview
 * creates a bottom-docked panel, or reuses one whose name equals the key, attaches a
 * PreviewItemControl that builds its content on first paint, and returns the panel's ID. The other
 * members look panels up by that ID. The controls dictionary maps each panel to its current item
 * control and is emptied by Close and Clear.
 */
using DevExpress.XtraBars.Docking;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using Nortavex.Controls.Docking;

namespace Nortavex.Controls.Preview
{
	public partial class PreviewControl : UserControl
	{
		public PreviewControl()
		{
			InitializeComponent();
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			Dock = DockStyle.Fill;
		}

		private Control control;
		private int? height;

		/// <summary>
		/// Call this before AddPreview to get a fixed panel height, since the height is applied as
		/// each panel is added. This control first takes the control's old parent, then the control
		/// moves inside it, so the two swap places in the control tree.
		/// </summary>
		public void Init(Control control, int? height)
		{
			this.control = control;
			this.height = height;

			Parent = control.Parent;
			control.Dock = DockStyle.Fill;
			control.Parent = this;
			control.MouseClick += ControlMouseClick;
		}

		private void ControlMouseClick(object sender, MouseEventArgs e)
		{
			Control control = sender as Control;

			if (control.Focused)
			{
				return;
			}

			control.Focus();
		}

		public void RestoreLayoutFromStream(Stream stream) => dockManager.RestoreLayoutFromStream(stream);
		public void SaveLayoutToStream(Stream stream) => dockManager.SaveLayoutToStream(stream);

		private readonly IDictionary<DockPanel, PreviewItemControl> controls = new Dictionary<DockPanel, PreviewItemControl>();

		/// <summary>
		/// Passing a key equal to an existing panel's Name reuses that panel and returns its same
		/// ID, replacing and disposing its old item control. controlFunc is not called here; it
		/// runs when the new item control is first painted.
		/// </summary>
		public Guid AddPreview(string key, string text, Func<Control> controlFunc, Color baseColor, Image image = null, Action<Guid> onShownAction = null)
		{
			DockPanel panel = dockManager.Panels.FirstOrDefault(i => i.Name == key);

			bool isNewPanel = panel == null;
			if (isNewPanel)
			{
				panel = dockManager.AddPanel(DockingStyle.Bottom);
			}

			ControlContainer container = panel.Controls.OfType<ControlContainer>().FirstOrDefault();

			if (container != null)
			{
				// Each call gives the panel's control container a fresh GUID name and keeps its
				// Site name in step with it.
				container.Name = Guid.NewGuid().ToString();
				if (container.Site != null)
				{
					container.Site.Name = container.Name;
				}
			}

			panel.Appearance.BorderColor = baseColor;

			panel.Text = text;
			panel.Image = image;
			panel.Name = key;

			if (height.HasValue)
			{
				panel.Height = height.Value;
			}

			if (!isNewPanel && controls.TryGetValue(panel, out PreviewItemControl oldItemControl))
			{
				oldItemControl.Parent = null;
				oldItemControl.Dispose();
			}

			PreviewItemControl previewItemControl = new PreviewItemControl();

			previewItemControl.OnBeforeShowAction = () =>
			{
				previewItemControl.AddControl(controlFunc.Invoke());
			};
			previewItemControl.OnAfterShowAction = () =>
			{
				onShownAction?.Invoke(panel.ID);
			};
			previewItemControl.Dock = DockStyle.Fill;
			previewItemControl.Visible = true;
			previewItemControl.Parent = panel;

			controls[panel] = previewItemControl;

			// Only a newly created panel is tabbed, and only when it is not the sole panel. For
			// example, with three new previews, the second and third are docked as tabs onto the
			// first.
			if (isNewPanel && dockManager.Panels.Count > 1)
			{
				panel.DockAsTab(dockManager.Panels[0]);
			}

			return panel.ID;
		}

		public void ResetPreviewScrollPosition(Guid panelId)
		{
			Control control = GetPreviewControl(panelId);
			if (control == null)
			{
				return;
			}

			control.ResetControlScrollPosition();
		}

		/// <summary>
		/// Returns null for an unknown ID or a panel with no item control. It also returns null
		/// before the item's first paint, because the content control is only created then.
		/// </summary>
		public Control GetPreviewControl(Guid panelId)
		{
			DockPanel panel = dockManager.Panels[panelId];

			if (panel == null)
			{
				return null;
			}

			if (!controls.TryGetValue(panel, out PreviewItemControl control))
			{
				return null;
			}

			return control.Control;
		}

		/// <summary>
		/// An unknown ID counts as visible. Only Hidden counts as not visible, so an auto-hidden
		/// panel reports true.
		/// </summary>
		public bool GetPreviewVisible(Guid panelId)
		{
			DockPanel panel = dockManager.Panels[panelId];

			if (panel == null)
			{
				return true;
			}

			return panel.Visibility != DockVisibility.Hidden;
		}

		public void SetPrivewVisible(Guid panelId, bool value) => dockManager.Panels[panelId].Visibility = value ? DockVisibility.Visible : DockVisibility.Hidden;

		/// <summary>
		/// Each call adds another handler to the panel, and a null action adds nothing.
		/// </summary>
		public void SetPrivewVisibleChangedAction(Guid panelId, Action action)
		{
			if (action == null)
			{
				return;
			}

			dockManager.Panels[panelId].VisibilityChanged += (object s, VisibilityChangedEventArgs e) =>
			{
				action.Invoke();
			};
		}

		public string GetPreviewCaption(Guid panelId) => dockManager.Panels[panelId].Text;

		/// <summary>
		/// Panels stay in the dock manager; only the panel map is forgotten, and the hosted control
		/// returns undocked to this control's parent.
		/// </summary>
		public void Close()
		{
			if (control != null)
			{
				control.Dock = DockStyle.None;
				control.Parent = Parent;
				control.MouseClick -= ControlMouseClick;
			}
			controls.Clear();
		}
		/// <summary>
		/// Empties the dock manager and the map but leaves the hosted control where it is, unlike
		/// Close.
		/// </summary>
		public void Clear()
		{
			dockManager.Clear();
			controls.Clear();
		}

		/// <summary>
		/// An unknown ID is ignored.
		/// </summary>
		public void SetPreviewView(Guid panelId, Image image, bool isEnabled = true)
		{
			DockPanel panel = dockManager.Panels[panelId];

			if (panel == null)
			{
				return;
			}

			panel.Image = image;
			panel.Enabled = isEnabled;
		}
	}
}
