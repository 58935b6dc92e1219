// Stand-in for DevExpress.XtraEditors.BreadCrumbEdit (no registry serves DevExpress): the path to
// the selected node, shown as a row of WinForms LinkLabels (the root glyph first); a click on a
// step selects that node, a right-click asks ShowUserActionMenu for the node menu.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    /// <summary>
    /// Here a FlowLayoutPanel of links with no EditValue and no text mode; the DevExpress
    /// BreadCrumbEdit is a BaseEdit editor whose path the user can also type.
    /// </summary>
    public class BreadCrumbEdit : FlowLayoutPanel
    {
        private BreadCrumbNode selectedNode;

        public BreadCrumbEdit()
        {
            WrapContents = false;
            AutoScroll = false;
            Height = 22;
        }

        public event BreadCrumbSelectedNodeChangedEventHandler SelectedNodeChanged;

        public RepositoryItemBreadCrumbEdit Properties { get; } = new RepositoryItemBreadCrumbEdit();

        public BreadCrumbNode SelectedNode
        {
            get => selectedNode;
            set
            {
                if (ReferenceEquals(selectedNode, value))
                {
                    return;
                }

                selectedNode = value;
                ShowPath();
                SelectedNodeChanged?.Invoke(this, new BreadCrumbSelectedNodeChangedEventArgs(value));
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button == MouseButtons.Right && Properties.RaiseShowUserActionMenu(this) && selectedNode != null && selectedNode.ChildNodes.Count > 0)
            {
                ShowChildMenu(selectedNode, e.Location);
            }
        }

        private void ShowPath()
        {
            SuspendLayout();
            Controls.Clear();
            if (Properties.ShowRootGlyph && Properties.RootGlyph != null)
            {
                var root = new PictureBox { Image = Properties.RootGlyph, SizeMode = PictureBoxSizeMode.Zoom, Size = new Size(18, 18), Cursor = Cursors.Hand };
                root.Click += (s, e) => Properties.RaiseRootGlyphClick(this);
                Controls.Add(root);
            }

            var path = new List<BreadCrumbNode>();
            for (var node = selectedNode; node != null; node = node.ParentNode)
            {
                path.Insert(0, node);
            }

            foreach (var node in path)
            {
                if (!node.ShowCaption)
                {
                    continue;
                }

                var step = node;
                var link = new LinkLabel { Text = node.Caption ?? string.Empty, AutoSize = true, Margin = new Padding(2, 3, 2, 0) };
                link.LinkClicked += (s, e) => SelectedNode = step;
                link.MouseUp += (s, e) =>
                {
                    if (e.Button == MouseButtons.Right && Properties.RaiseShowUserActionMenu(this) && step.ChildNodes.Count > 0)
                    {
                        ShowChildMenu(step, PointToClient(link.PointToScreen(e.Location)));
                    }
                };
                Controls.Add(link);
                Controls.Add(new Label { Text = "\u203A", AutoSize = true, Margin = new Padding(0, 3, 0, 0) });
            }

            ResumeLayout(true);
        }

        private void ShowChildMenu(BreadCrumbNode node, Point location)
        {
            var menu = new ContextMenuStrip();
            foreach (var child in node.ChildNodes)
            {
                var target = child;
                menu.Items.Add(child.Caption, child.Image, (s, e) => SelectedNode = target);
            }

            menu.Show(this, location);
        }
    }
}
