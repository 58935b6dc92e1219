// Stand-in for DevExpress.XtraTreeList.TreeList (no registry serves DevExpress): a WinForms TreeView
// over a self-referencing DataSource: each row becomes a node under the row whose KeyFieldName
// value equals its ParentFieldName value (rows without such a parent are roots). A node shows the
// text of the first visible column. Several nodes may be selected (they are drawn highlighted);
// GetStateImage picks a node's state image, NodeCellStyle its colours and the conditional
// formats apply to the rows they fit. Right-clicking opens the node menu through PopupMenuShowing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using DevExpress.XtraTreeList.Data;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Localization;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraTreeList.StyleFormatConditions;

namespace DevExpress.XtraTreeList
{
    public class TreeList : TreeView
    {
        private IList source = new object[0];
        private PropertyDescriptorCollection properties = new PropertyDescriptorCollection(null);
        private object dataSource;
        private object stateImageList;
        private int selectLock;
        private bool selectionDirty;

        public TreeList()
        {
            Columns = new TreeListColumnCollection(this);
            Nodes = new TreeListNodes(null);
            Selection = new TreeListMultiSelection(this);
            HideSelection = false;
            FullRowSelect = true;
        }

        public event GetStateImageEventHandler GetStateImage;
        public event GetCustomNodeCellStyleEventHandler NodeCellStyle;
        public event RowCellClickEventHandler RowCellClick;
        public event PopupMenuShowingEventHandler PopupMenuShowing;
        public event EventHandler SelectionChanged;
        public event CustomColumnDataEventHandler CustomUnboundColumnData;

        public TreeListColumnCollection Columns { get; }

        public new TreeListNodes Nodes { get; }

        public TreeListMultiSelection Selection { get; }

        public TreeListFormatRuleCollection FormatRules { get; } = new TreeListFormatRuleCollection();

        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();

        public TreeListOptionsView OptionsView { get; } = new TreeListOptionsView();

        public TreeListOptionsBehavior OptionsBehavior { get; } = new TreeListOptionsBehavior();

        public TreeListOptionsMenu OptionsMenu { get; } = new TreeListOptionsMenu();

        public ShowButtonModeEnum ShowButtonMode { get; set; }

        /// <summary>Never on both: the tree shows no scroll bars.</summary>
        public ScrollVisibility HorzScrollVisibility
        {
            get => horzScrollVisibility;
            set
            {
                horzScrollVisibility = value;
                // Scrolling turns off only when both bars are set to Never, because the TreeView
                // has a single Scrollable switch; DevExpress hides each bar on its own.
                Scrollable = horzScrollVisibility != ScrollVisibility.Never || vertScrollVisibility != ScrollVisibility.Never;
            }
        }

        public ScrollVisibility VertScrollVisibility
        {
            get => vertScrollVisibility;
            set
            {
                vertScrollVisibility = value;
                Scrollable = horzScrollVisibility != ScrollVisibility.Never || vertScrollVisibility != ScrollVisibility.Never;
            }
        }

        private ScrollVisibility horzScrollVisibility;
        private ScrollVisibility vertScrollVisibility;

        /// <summary>Holds painting until EndInit.</summary>
        public void BeginInit()
        {
            BeginUpdate();
        }

        /// <summary>Applies ShowButtons and paints again.</summary>
        public void EndInit()
        {
            // ShowButtons is read only here, so a change made after EndInit has no effect until
            // the next EndInit; DevExpress applies it at once.
            ShowPlusMinus = OptionsView.ShowButtons;
            EndUpdate();
        }

        public TreeListOptionsSelection OptionsSelection { get; } = new TreeListOptionsSelection();

        public TreeListAppearanceCollection Appearance { get; } = new TreeListAppearanceCollection();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public string KeyFieldName { get; set; } = "ID";

        public string ParentFieldName { get; set; } = "ParentID";

        /// <summary>
        /// Every style but NoBorder is drawn as a single line and reads back as Default, whereas
        /// DevExpress returns the style that was set.
        /// </summary>
        public new BorderStyles BorderStyle
        {
            get => base.BorderStyle == System.Windows.Forms.BorderStyle.None ? BorderStyles.NoBorder : BorderStyles.Default;
            set => base.BorderStyle = value == BorderStyles.NoBorder ? System.Windows.Forms.BorderStyle.None : System.Windows.Forms.BorderStyle.FixedSingle;
        }

        /// <summary>The state images (an ImageCollection or an ImageList).</summary>
        public new object StateImageList
        {
            get => stateImageList;
            set
            {
                stateImageList = value;
                RefreshStateImages();
            }
        }

        public object DataSource
        {
            get => dataSource;
            set
            {
                dataSource = value;
                RefreshDataSource();
            }
        }

        public TreeListNode FocusedNode
        {
            get => (SelectedNode?.Tag) as TreeListNode;
            set => SelectedNode = value?.TreeNode;
        }

        /// <summary>Builds the nodes again from the data source, keeping the expanded and focused rows.</summary>
        public void RefreshDataSource()
        {
            var data = dataSource is DataTable table ? table.DefaultView : dataSource is IListSource listSource ? listSource.GetList() : dataSource;
            source = data as IList ?? (data as IEnumerable)?.Cast<object>().ToList() ?? (IList)new object[0];
            properties = data == null ? new PropertyDescriptorCollection(null) : ListBindingHelper.GetListItemProperties(data);
            RefreshStateImages();
            var focusedKey = FocusedNode?.GetValue(KeyFieldName);
            var expandedKeys = new HashSet<object>(AllNodes().Where(n => n.Expanded).Select(n => n.GetValue(KeyFieldName)));
            var selectedKeys = new HashSet<object>(Selection.Select(n => n.GetValue(KeyFieldName)));

            BeginUpdate();
            try
            {
                base.Nodes.Clear();
                Nodes.ClearItems();
                Selection.ClearItems();
                var byKey = new Dictionary<object, TreeListNode>();
                var all = new List<TreeListNode>();
                for (var index = 0; index < source.Count; index++)
                {
                    var node = new TreeListNode(this, index);
                    all.Add(node);
                    var key = node.GetValue(KeyFieldName);
                    if (key != null && !byKey.ContainsKey(key))
                    {
                        byKey[key] = node;
                    }
                }

                foreach (var node in all)
                {
                    var parentKey = node.GetValue(ParentFieldName);
                    if (parentKey != null && byKey.TryGetValue(parentKey, out var parent) && parent != node && !IsAncestor(node, parent))
                    {
                        parent.Nodes.AddItem(node);
                        parent.TreeNode.Nodes.Add(node.TreeNode);
                    }
                    else
                    {
                        Nodes.AddItem(node);
                        base.Nodes.Add(node.TreeNode);
                    }
                }

                foreach (var node in all)
                {
                    UpdateNode(node);
                    var key = node.GetValue(KeyFieldName);
                    if (key != null && expandedKeys.Contains(key))
                    {
                        node.TreeNode.Expand();
                    }

                    if (key != null && selectedKeys.Contains(key))
                    {
                        Selection.AddItem(node);
                    }

                    if (key != null && Equals(key, focusedKey))
                    {
                        SelectedNode = node.TreeNode;
                    }
                }
            }
            finally
            {
                EndUpdate();
            }
        }

        public object GetDataRecordByNode(TreeListNode node) => node == null || node.SourceIndex >= source.Count ? null : source[node.SourceIndex];

        /// <summary>The data row of the node with the id (null when the rows are no DataRows).</summary>
        public DataRow GetDataRow(int nodeId)
        {
            var record = nodeId >= 0 && nodeId < source.Count ? source[nodeId] : null;
            return (record as DataRowView)?.Row ?? record as DataRow;
        }

        public TreeListNode FindNode(Predicate<TreeListNode> match) => AllNodes().FirstOrDefault(n => match(n));

        public TreeListNode FindNodeByFieldValue(string fieldName, object value) => AllNodes().FirstOrDefault(n => Equals(n.GetValue(fieldName), value) || (value != null && Equals(Convert.ToString(n.GetValue(fieldName)), Convert.ToString(value))));

        public new TreeListNode GetNodeAt(Point point) => (base.GetNodeAt(point)?.Tag) as TreeListNode;

        public TreeListHitInfo CalcHitInfo(Point point)
        {
            var node = GetNodeAt(point);
            var test = HitTest(point);
            // Column is always the first visible column, wherever the point lies; DevExpress
            // reports the column under the point.
            return new TreeListHitInfo
            {
                Node = node,
                Column = node == null ? null : Columns.VisibleColumns.FirstOrDefault(),
                HitInfoType = node == null ? HitInfoType.Empty : test.Location == TreeViewHitTestLocations.StateImage ? HitInfoType.StateImage
                    : test.Location == TreeViewHitTestLocations.PlusMinus ? HitInfoType.Button : HitInfoType.Cell,
            };
        }

        public void SelectNode(TreeListNode node)
        {
            if (node != null && !Selection.Contains(node))
            {
                Selection.AddItem(node);
                OnSelectionChanged();
            }
        }

        public void ClearSelection()
        {
            if (Selection.Count > 0)
            {
                Selection.ClearItems();
                OnSelectionChanged();
            }
        }

        public void SaveLayoutToStream(Stream stream)
        {
            new XElement("TreeListLayout", Columns.Select(c => new XElement("Column",
                new XAttribute("FieldName", c.FieldName ?? string.Empty),
                new XAttribute("Visible", c.Visible),
                new XAttribute("VisibleIndex", c.VisibleIndex),
                new XAttribute("Width", c.Width)))).Save(stream);
        }

        public void RestoreLayoutFromStream(Stream stream)
        {
            var xml = XElement.Load(stream);
            if (xml.Name != "TreeListLayout")
            {
                throw new InvalidDataException("Not a tree list layout.");
            }

            foreach (var element in xml.Elements("Column"))
            {
                var column = Columns[(string)element.Attribute("FieldName")];
                if (column != null)
                {
                    column.VisibleIndex = (int)element.Attribute("VisibleIndex");
                    column.Visible = (bool)element.Attribute("Visible");
                    column.Width = (int)element.Attribute("Width");
                }
            }

            RefreshDataSource();
        }

        internal object GetNodeValue(TreeListNode node, string fieldName)
        {
            var column = Columns[fieldName];
            if (column != null)
            {
                return GetNodeValue(node, column);
            }

            var property = properties.Find(fieldName ?? string.Empty, true);
            var row = GetDataRecordByNode(node);
            var value = property == null || row == null ? null : property.GetValue(row);
            return value == DBNull.Value ? null : value;
        }

        /// <summary>
        /// The column's value in the node's row: from CustomUnboundColumnData for an unbound column
        /// or a column whose field the rows do not have, else from the field.
        /// </summary>
        internal object GetNodeValue(TreeListNode node, TreeListColumn column)
        {
            if (column.UnboundType != UnboundColumnType.Bound || properties.Find(column.FieldName ?? string.Empty, true) == null)
            {
                var args = new CustomColumnDataEventArgs(column, GetDataRecordByNode(node));
                CustomUnboundColumnData?.Invoke(this, args);
                return args.Value;
            }

            var property = properties.Find(column.FieldName ?? string.Empty, true);
            var row = GetDataRecordByNode(node);
            var value = property == null || row == null ? null : property.GetValue(row);
            return value == DBNull.Value ? null : value;
        }

        internal void OnColumnsChanged()
        {
            foreach (var node in AllNodes())
            {
                UpdateNode(node);
            }
        }

        protected override void OnNodeMouseClick(TreeNodeMouseClickEventArgs e)
        {
            base.OnNodeMouseClick(e);
            if (e.Node.Tag is TreeListNode node)
            {
                // The event carries the first visible column and a wheel delta of 0, whichever
                // cell was clicked; DevExpress passes the clicked cell's column.
                RowCellClick?.Invoke(this, new RowCellClickEventArgs(new MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, 0), node, Columns.VisibleColumns.FirstOrDefault()));
            }
        }

        protected override void OnAfterSelect(TreeViewEventArgs e)
        {
            base.OnAfterSelect(e);
            if (!OptionsSelection.MultiSelect && e.Node?.Tag is TreeListNode node)
            {
                Selection.ClearItems();
                Selection.AddItem(node);
                OnSelectionChanged();
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button != MouseButtons.Right)
            {
                return;
            }

            var hit = CalcHitInfo(e.Location);
            var menu = hit.Node == null ? new TreeListMenu(this) : new TreeListNodeMenu(this, hit.Node);
            var args = new PopupMenuShowingEventArgs(menu, hit.Node == null ? TreeListMenuType.User : TreeListMenuType.Node, hit, e.Location);
            PopupMenuShowing?.Invoke(this, args);
            if (args.Allow && menu.Items.Count > 0)
            {
                menu.ToContextMenuStrip().Show(this, e.Location);
            }
        }

        internal void BeginSelect()
        {
            selectLock++;
        }

        internal void EndSelect()
        {
            if (selectLock > 0 && --selectLock == 0 && selectionDirty)
            {
                OnSelectionChanged();
            }
        }

        internal IEnumerable<TreeListNode> AllNodes()
        {
            var stack = new Stack<TreeListNode>(Nodes.Reverse());
            while (stack.Count > 0)
            {
                var node = stack.Pop();
                yield return node;
                foreach (var child in node.Nodes.Reverse())
                {
                    stack.Push(child);
                }
            }
        }

        private void OnSelectionChanged()
        {
            foreach (var node in AllNodes())
            {
                PaintNode(node);
            }

            if (selectLock > 0)
            {
                selectionDirty = true;
                return;
            }

            selectionDirty = false;
            SelectionChanged?.Invoke(this, EventArgs.Empty);
        }

        private void UpdateNode(TreeListNode node)
        {
            var column = Columns.VisibleColumns.FirstOrDefault();
            node.TreeNode.Text = column == null ? string.Empty : node.GetDisplayText(column);
            var state = new GetStateImageEventArgs(node);
            GetStateImage?.Invoke(this, state);
            // A negative index leaves the node's earlier state image in place, while in DevExpress
            // -1 shows no state image.
            if (state.NodeImageIndex >= 0)
            {
                node.TreeNode.StateImageIndex = state.NodeImageIndex;
            }

            PaintNode(node);
        }

        private void PaintNode(TreeListNode node)
        {
            var appearance = new AppearanceObject();
            var record = GetDataRecordByNode(node);
            // Only expression rules take effect here: each gives its BackColor, ForeColor and Font
            // to the whole node, so the last fitting one wins, and other rule types change
            // nothing, unlike DevExpress.
            foreach (var rule in FormatRules.Where(r => r.Enabled && r.Rule != null && r.Rule.IsFit(record)))
            {
                if (rule.Rule is XtraEditors.FormatConditionRuleExpression expression && expression.Appearance != null)
                {
                    appearance.BackColor = expression.Appearance.BackColor;
                    appearance.ForeColor = expression.Appearance.ForeColor;
                    appearance.Font = expression.Appearance.Font;
                }
            }

            // NodeCellStyle is raised once per node with the first visible column, and its
            // appearance colours the whole row; DevExpress raises it for each cell.
            var style = new GetCustomNodeCellStyleEventArgs(node, Columns.VisibleColumns.FirstOrDefault(), appearance);
            NodeCellStyle?.Invoke(this, style);
            var selected = OptionsSelection.MultiSelect && node.Selected;
            node.TreeNode.BackColor = selected ? SystemColors.Highlight : appearance.BackColor;
            node.TreeNode.ForeColor = selected ? SystemColors.HighlightText : appearance.ForeColor;
            node.TreeNode.NodeFont = appearance.Font;
        }

        private void RefreshStateImages()
        {
            if (stateImageList is ImageList list)
            {
                base.StateImageList = list;
            }
            else if (stateImageList is ImageCollection collection)
            {
                var images = new ImageList { ColorDepth = ColorDepth.Depth32Bit };
                foreach (var image in collection.Images)
                {
                    images.Images.Add(image);
                }

                base.StateImageList = images;
            }
            else
            {
                base.StateImageList = null;
            }
        }

        private static bool IsAncestor(TreeListNode node, TreeListNode candidate)
        {
            for (var parent = candidate.ParentNode; parent != null; parent = parent.ParentNode)
            {
                if (parent == node)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
