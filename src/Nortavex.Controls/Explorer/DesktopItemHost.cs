/*
 * Hosts a widget under a top-docked tool bar: AddAction turns each action info into a tool bar
 * button and wires it by the info's type, and any other control added to the host is brought to
 * the front. Plain buttons forward their click to the action, while checked buttons also keep the
 * info's Checked in step with the button.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraBars;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Holds a desktop widget under a tool bar of its actions.
    /// </summary>
    internal class DesktopItemHost : UserControl
    {
        private readonly ToolStrip toolBar;

        public DesktopItemHost()
        {
            toolBar = new ToolStrip { Dock = DockStyle.Top, GripStyle = ToolStripGripStyle.Hidden };
            Controls.Add(toolBar);
        }

        /// <summary>
        /// Adds a button for the action; alignRight puts it at the right end of the bar.
        /// </summary>
        public void AddAction(DesktopItemActionInfo action, bool alignRight)
        {
            // With an image the button shows only the image, and the text remains visible as the
            // tool tip.
            var button = new ToolStripButton(action.Text, action.Image)
            {
                DisplayStyle = action.Image != null ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.Text,
                ToolTipText = action.Text,
                Alignment = alignRight ? ToolStripItemAlignment.Right : ToolStripItemAlignment.Left
            };
            // Action infos of any other type still get a button, but nothing handles its click.
            switch (action)
            {
                case DesktopItemActionButtonInfo b:
                    button.Click += (s, e) => b.Action?.Invoke(s, e);
                    break;
                case DesktopItemActionCheckedButtonInfo c:
                    button.Name = c.Name;
                    button.CheckOnClick = true;
                    button.Checked = c.Checked;
                    // Writing the state back makes c.Checked follow each user toggle.
                    button.CheckedChanged += (s, e) => c.Checked = button.Checked;
                    button.Click += (s, e) => c.Action?.Invoke(s, new ItemClickEventArgs(null));
                    break;
            }
            toolBar.Items.Add(button);
        }

        public void AddActions(IEnumerable<DesktopItemActionInfo> actions)
        {
            // A null sequence adds nothing; every action added here sits at the left end.
            if (actions == null) return;
            foreach (var action in actions)
            {
                AddAction(action, false);
            }
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            // The widget fills what the tool bar leaves.
            if (e.Control != toolBar) e.Control.BringToFront();
        }
    }
}
