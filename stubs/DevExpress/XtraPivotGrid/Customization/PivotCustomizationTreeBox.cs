// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeBox (no registry serves DevExpress): the field list: a WinForms TreeView
// of the tree from CreateFieldsTree (folders when the view data shows a tree), rows painted by the
// view infos from CreateItemViewInfo; checking a field shows or hides it.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils.Drawing;
using DevExpress.XtraEditors.Customization;
using DevExpress.XtraPivotGrid.Customization.ViewInfo;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    /// <summary>
    /// Shows the fields tree in a checkbox TreeView filled when the handle is created; the tree is
    /// built on first access, grouped by Data.ShowCustomizationTree. Each TreeNode's Tag holds its
    /// tree node: expand and collapse copy into IsExpanded, checking sets the field's Visible, and
    /// every row is painted by a view info from CreateItemViewInfo over the full client width.
    /// </summary>
    public class PivotCustomizationTreeBox : CustomizationListBoxBase
    {
        private readonly TreeView _treeView;
        private PivotCustomizationFieldsTreeBase _fieldsTree;

        public PivotCustomizationTreeBox(CustomizationForm form)
        {
            Form = form;
            _treeView = new TreeView { Dock = DockStyle.Fill, CheckBoxes = true, DrawMode = TreeViewDrawMode.OwnerDrawText };
            _treeView.DrawNode += OnDrawNode;
            _treeView.AfterCheck += OnAfterCheck;
            _treeView.AfterExpand += (o, e) => ((PivotCustomizationTreeNodeBase)e.Node.Tag).IsExpanded = true;
            _treeView.AfterCollapse += (o, e) => ((PivotCustomizationTreeNodeBase)e.Node.Tag).IsExpanded = false;
            Controls.Add(_treeView);
        }

        public CustomizationForm Form { get; }

        public PivotGridViewInfoData Data => Form.Data;

        public CustomizationFormFields CustomizationFields => new CustomizationFormFields(Data);

        public PivotCustomizationFieldsTreeBase FieldsTree
        {
            get
            {
                if (_fieldsTree == null)
                {
                    _fieldsTree = CreateFieldsTree();
                    _fieldsTree.Build(Data.ShowCustomizationTree);
                }

                return _fieldsTree;
            }
        }

        protected override void OnHandleCreated(System.EventArgs e)
        {
            base.OnHandleCreated(e);
            FillTree();
        }

        protected virtual PivotCustomizationFieldsTreeBase CreateFieldsTree()
        {
            return new PivotCustomizationFieldsTreeBase(CustomizationFields, new PivotCustomizationTreeNodeFactory(Data));
        }

        protected virtual CustomizationItemViewInfo CreateItemViewInfo(IVisualCustomizationTreeItem item)
        {
            return new CustomizationTreeItemViewInfo(this, item);
        }

        private void FillTree()
        {
            _treeView.Nodes.Clear();
            AddNodes(_treeView.Nodes, FieldsTree.Root);
        }

        private static void AddNodes(TreeNodeCollection target, PivotCustomizationTreeNodeBase parent)
        {
            foreach (var node in parent.Children)
            {
                var treeNode = new TreeNode(node.Caption) { Tag = node, Checked = node.Field == null || node.Field.Field.Visible };
                target.Add(treeNode);
                AddNodes(treeNode.Nodes, node);
                if (node.IsExpanded)
                {
                    treeNode.Expand();
                }
            }
        }

        private void OnDrawNode(object sender, DrawTreeNodeEventArgs e)
        {
            var item = (IVisualCustomizationTreeItem)e.Node.Tag;
            var selected = (e.State & TreeNodeStates.Selected) != 0;
            var bounds = new Rectangle(0, e.Bounds.Y, _treeView.ClientSize.Width, e.Bounds.Height);
            CreateItemViewInfo(item).Paint(new GraphicsCache(e.Graphics), bounds, (e.State & TreeNodeStates.Hot) != 0, selected,
                (e.State & TreeNodeStates.Focused) != 0);
        }

        private static void OnAfterCheck(object sender, TreeViewEventArgs e)
        {
            var node = (PivotCustomizationTreeNodeBase)e.Node.Tag;
            if (node.Field != null)
            {
                node.Field.Field.Visible = e.Node.Checked;
            }
        }
    }
}
