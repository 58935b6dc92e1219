/*
 * Shows a flat folder list as an expanded tree with one selected folder, and reports clicks,
 * drag-and-drop and context-menu requests to its subscribers through events. Init builds and wires
 * the TreeList, so it has to run before RefreshItems, which binds a new list, rebuilds the
 * per-image state icons and moves the text-change subscription to the new list. The selectedNode
 * field holds the one folder treated as selected. Left clicks and SelectNodeById change it, and
 * every other selection change is undone by OnFoldersSelectionChanged. Drops go through only where
 * DragOver's subscriber returned an effect other than None.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Menu;
using DevExpress.XtraTreeList.Nodes;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Helpers;
using Nortavex.Utils;

namespace Nortavex.Controls.Explorer
{
    internal class ItemFoldersControl : UserControl
    {
        /// <summary>
        /// Used only when a context-menu action item is clicked, to run that item's action.
        /// </summary>
        private IInteractiveContext interactiveContext;
        
        private TreeList folders;

        /// <summary>
        /// Maps a folder Id to its index in the state image list. It is rebuilt on every
        /// RefreshItems so that the indexes match the images added there.
        /// </summary>
        private IDictionary<long, Int32> itemImageIndexs;

        /// <summary>
        /// The only node this control treats as selected. The SelectionChanged handler keeps
        /// resetting the tree's selection to this node, and null means nothing is selected.
        /// </summary>
        private TreeListNode selectedNode;

        public event Action<NavigationItemFolderInfo> OnFolderSelected;

        /// <summary>
        /// The subscriber's return value becomes the drag effect for the folder under the cursor.
        /// With no subscriber, the effect stays None and drops are ignored.
        /// </summary>
        public event Func<NavigationItemFolderInfo, IDataObject, DragDropEffects> OnFoldersDragOver;

        public event Action<NavigationItemFolderInfo, IDataObject> OnFoldersDragDrop;

        public event Func<NavigationItemFolderInfo, IEnumerable<INavigationItemFolderMenuItem>> OnPopupMenuShowing;
        
        private CaptionInfo fullCollapseInfo;
        private CaptionInfo fullExpandInfo;
        private CaptionInfo collapseInfo;
        private CaptionInfo expandInfo;


        /// <summary>
        /// Must run before RefreshItems, because SetTextColumnFormatter and the image code need the
        /// Text column and the image collection created here.
        /// </summary>
        public void Init(IInteractiveContext interactiveContext, CaptionInfo fullCollapseInfo, CaptionInfo fullExpandInfo, CaptionInfo collapseInfo, CaptionInfo expandInfo)
        {
            this.interactiveContext = interactiveContext;

            this.fullCollapseInfo = fullCollapseInfo;
            this.fullExpandInfo = fullExpandInfo;
            this.collapseInfo = collapseInfo;
            this.expandInfo = expandInfo;

            this.folders = new TreeList();
            this.folders.Dock = DockStyle.Fill;
            this.folders.Parent = this;

            this.folders.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;

            this.folders.OptionsView.ShowColumns = false;
            this.folders.OptionsView.ShowHorzLines = false;
            this.folders.OptionsView.ShowVertLines = false;
            this.folders.OptionsView.ShowIndicator = false;

            this.folders.OptionsBehavior.Editable = false;
            this.folders.OptionsBehavior.ReadOnly = true;

            // The tree is built from the flat list by matching each record's ParentId to another
            // record's Id.
            this.folders.KeyFieldName = "Id";
            this.folders.ParentFieldName = "ParentId";

            this.folders.Columns.AddVisible("Text");
            // Has to follow AddVisible, because the formatter looks up the Text column and fails
            // if it is missing.
            SetTextColumnFormatter();
            // RefreshItems fills this collection and casts it back to ImageCollection, so it must
            // stay of that type.
            this.folders.StateImageList = new ImageCollection();
            this.folders.GetStateImage += OnFoldersGetStateImage;

            this.folders.OptionsSelection.MultiSelectMode = TreeListMultiSelectMode.RowSelect;
            // Multi-select is turned on, but the selection handlers always narrow it back to one
            // node.
            this.folders.OptionsSelection.MultiSelect = true;
            // With focus highlighting off, the LightGray back color from OnFoldersNodeCellStyle is
            // the only selection cue.
            this.folders.OptionsSelection.EnableAppearanceFocusedRow = false;
            this.folders.OptionsSelection.EnableAppearanceFocusedCell = false;

            this.folders.NodeCellStyle += OnFoldersNodeCellStyle;
            this.folders.RowCellClick += OnFoldersRowCellClick;
            this.folders.SelectionChanged += OnFoldersSelectionChanged;

            this.folders.AllowDrop = true;
            // ReSharper disable once RedundantDelegateCreation
            this.folders.DragOver += new DragEventHandler(FoldersDragOver);
            // ReSharper disable once RedundantDelegateCreation
            this.folders.DragDrop += new DragEventHandler(FoldersDragDrop);

            this.folders.PopupMenuShowing += FoldersPopupMenuShowing;

            // Passes the four captions from Init to the shared helper, which attaches the collapse
            // and expand items to this tree.
            TreeListHelper.InitCollapseExpandMenuItems(this.folders, fullCollapseInfo, fullExpandInfo, collapseInfo, expandInfo);
        }

        private void SetTextColumnFormatter()
        {
            // Single throws unless exactly one column is bound to Text.
            var column = this.folders.Columns.Single(x => string.Equals(x.FieldName, "Text"));

            // Any earlier rich-text editor is removed and disposed, so that repeated calls from
            // RefreshItems never leave more than one editor in the repository.
            var editor = this.folders.RepositoryItems.OfType<RepositoryItemRichTextEdit>().SingleOrDefault();
            if (editor != null)
            {
                this.folders.RepositoryItems.Remove(editor);
                editor.Dispose();
            }

            editor = new RepositoryItemRichTextEdit();
            // Folder text is rendered as HTML, so markup in Text is shown formatted.
            editor.DocumentFormat = DevExpress.XtraRichEdit.DocumentFormat.Html;
            this.folders.RepositoryItems.Add(editor);

            column.ColumnEdit = editor;
        }

        public TreeList GetFoldersControl()
        {
            return this.folders;
        }

        /// <summary>
        /// Очистить выделение
        /// </summary>
        public void ClearSelection()
        {
            // The control is disabled while the selection is reset and is enabled again by the
            // finally block, even if the reset throws.
            Enabled = false;

            try
            {
                selectedNode = null;
                // Calls the handler directly: with selectedNode now null, the handler clears the
                // tree's selection and selects nothing.
                OnFoldersSelectionChanged(folders, new EventArgs());
            }
            finally
            {
                Enabled = true;
            }
        }

        /// <summary>
        /// Выделения узла по идентификатору
        /// </summary>
        /// <param name="folderId">Идентификатор папки</param>
        public void SelectNodeById(long folderId)
        {
            // The handler is unhooked during the change so that the selection made here is not
            // reset against the old selectedNode.
            this.folders.SelectionChanged -= OnFoldersSelectionChanged;
            this.folders.Selection.BeginSelect();

            try
            {
                var selectedNode = this.folders.FindNodeByFieldValue("Id", folderId);
                // If no node has this Id, the selection stays as it was and OnFolderSelected is
                // not raised.
                if (selectedNode != null)
                {
                    this.folders.ClearSelection();
                    this.folders.SelectNode(selectedNode);

                    this.selectedNode = selectedNode;

                    OnFolderSelected.Invoke(this.folders.GetDataRecordByNode(selectedNode) as NavigationItemFolderInfo);
                }
            }
            finally
            {
                this.folders.SelectionChanged += OnFoldersSelectionChanged;
                this.folders.Selection.EndSelect();
            }
        }

        public void RefreshItems(NavigationItemFolderList items)
        {
            this.SafeInvoke(c =>
            {
                this.folders.BeginUpdate();
                try
                {
                    // The text-change handler is removed from the previous list so that edits to a
                    // list no longer shown do not refresh this tree.
                    var oldItems = this.folders.DataSource as NavigationItemFolderList;
                    if (!oldItems.IsEmpty())
                    {
                        oldItems.OnChangeText -= OnFolderChangeText;
                    }

                    // Выставить form-текст
                    SetTextColumnFormatter();

                    // The old node belongs to the previous data source, so it is dropped before
                    // rebinding.
                    this.selectedNode = null;

                    this.folders.DataSource = items;

                    // Устанавливаем иконки
                    var itemImageGroups = items?.ToLookup(i => i.Image, i => i.Id);

                    // Each Id gets its group's position, so for the example A→0, C→0 and B→1.
                    // ToDictionary throws if the same Id appears twice.
                    this.itemImageIndexs = itemImageGroups?
                        .SelectMany((g, index) => g.Select(i => new { id = i, index }))
                        .ToDictionary(i => i.id, i => i.index);

                    var images = this.folders.StateImageList as ImageCollection;
                    images.Clear();

                    if (itemImageGroups != null && itemImageGroups.Count > 0)
                    {
                        // The images are added in the same group order, so index 0 is X and index
                        // 1 is Y, which matches the dictionary.
                        images.Images.AddRange(itemImageGroups.Select(i => i.Key).ToList());
                    }

                    if (!items.IsEmpty())
                    {
                        items.OnChangeText += OnFolderChangeText;
                    }
                }
                finally
                {
                    this.folders.EndUpdate();
                    // Runs after EndUpdate, so every refresh shows the whole tree expanded.
                    this.folders.ExpandAll();
                    this.folders.RefreshDataSource();
                }
            }, true);
        }

        private void FoldersPopupMenuShowing(object sender, PopupMenuShowingEventArgs e)
        {
            // Only the node menu is allowed, and the tree's other context menus are suppressed.
            e.Allow = e.MenuType == TreeListMenuType.Node;

            if (!e.Allow)
            {
                return;
            }

            if (OnPopupMenuShowing == null)
            {
                return;
            }

            // The record under the right-clicked node is passed to the subscriber, which decides
            // which items to show.
            var item = this.folders.GetDataRecordByNode(e.HitInfo.Node) as NavigationItemFolderInfo;

            var menuItems = OnPopupMenuShowing.Invoke(item);
            if (menuItems.IsEmpty())
            {
                return;
            }

            AddMenuItems(e.Menu.Items, menuItems);
        }

        private void AddMenuItems(DXMenuItemCollection items, IEnumerable<INavigationItemFolderMenuItem> menuItems)
        {
            foreach (var menuItem in menuItems)
            {
                DXMenuItem current = null;

                switch (menuItem)
                {
                    case NavigationItemFolderActionInfo info:
                        current = new DXMenuItem(menuItem.Text);
                        // The click runs the action through the interactive context, which passes
                        // it the IInteractive it needs.
                        current.Click += async (x, y) => await interactiveContext.ExecuteAsInteractiveAsync(async i => await info.Action(i));
                        break;

                    case NavigationItemFolderSubMenuInfo info:
                        var subMenu = new DXSubMenuItem(menuItem.Text);
                        current = subMenu;
                        // Submenus are filled recursively, so nested menu descriptions of any
                        // depth are built.
                        AddMenuItems(subMenu.Items, info.MenuItems);
                        break;

                    // Any menu item type other than the action and submenu types throws.
                    default: throw new ArgumentOutOfRangeException("info");
                }

                current.ImageOptions.Image = menuItem.Image;
                // HasSeparator makes the item start a new group, which draws a separator line
                // above it.
                current.BeginGroup = menuItem.HasSeparator;

                items.Add(current);
            }
        }

        private void FoldersDragDrop(object sender, DragEventArgs e)
        {
            // DragOver set this effect, so a drop over a place where DragOver refused it does
            // nothing.
            if (e.Effect == DragDropEffects.None)
            {
                return;
            }

            if (OnFoldersDragDrop == null)
            {
                return;
            }

            // The drag event gives screen coordinates, and GetNodeAt needs client coordinates.
            var location = this.folders.PointToClient(new Point(e.X, e.Y));
            var node = this.folders.GetNodeAt(location);
            if (node == null)
            {
                return;
            }

            var item = this.folders.GetDataRecordByNode(node) as NavigationItemFolderInfo;

            OnFoldersDragDrop.Invoke(item, e.Data);
        }

        private void FoldersDragOver(object sender, DragEventArgs e)
        {
            // Resetting the effect first means a missing subscriber or empty space under the
            // cursor refuses the drop.
            e.Effect = DragDropEffects.None;

            if (OnFoldersDragOver == null)
            {
                return;
            }

            var location = this.folders.PointToClient(new Point(e.X, e.Y));
            var node = this.folders.GetNodeAt(location);
            if (node == null)
            {
                return;
            }

            var item = this.folders.GetDataRecordByNode(node) as NavigationItemFolderInfo;
            
            e.Effect = OnFoldersDragOver.Invoke(item, e.Data);
        }

        private void OnFoldersSelectionChanged(object sender, EventArgs e)
        {
            // Unhooked so that the ClearSelection and SelectNode calls below do not re-enter this
            // handler.
            this.folders.SelectionChanged -= OnFoldersSelectionChanged;
            this.folders.Selection.BeginSelect();

            try
            {
                // Whatever the user or the tree selected is dropped, and only selectedNode is
                // restored.
                this.folders.ClearSelection();
                if (this.selectedNode == null)
                {
                    return;
                }

                this.folders.SelectNode(this.selectedNode);
            }
            finally
            {
                this.folders.Selection.EndSelect();
                this.folders.SelectionChanged += OnFoldersSelectionChanged;
            }
        }

        private void OnFoldersNodeCellStyle(object sender, GetCustomNodeCellStyleEventArgs e)
        {
            if (!e.Node.Selected)
            {
                return;
            }

            // Only selected rows are colored, because the focused-row appearance is turned off in
            // Init.
            e.Appearance.BackColor = Color.LightGray;
        }

        private void OnFoldersRowCellClick(object sender, RowCellClickEventArgs e)
        {
            // Right and middle clicks do not change the selection. Right clicks go to the node
            // menu instead.
            if (e.Button != MouseButtons.Left)
            {
                return;
            }

            this.folders.SelectionChanged -= OnFoldersSelectionChanged;
            this.folders.Selection.BeginSelect();

            try
            {
                this.folders.ClearSelection();
                // Clicking replaces the whole selection with this single node before
                // OnFolderSelected is raised.
                this.folders.SelectNode(e.Node);

                this.selectedNode = e.Node;

                OnFolderSelected.Invoke(this.folders.GetDataRecordByNode(e.Node) as NavigationItemFolderInfo);
            }
            finally
            {
                this.folders.Selection.EndSelect();
                this.folders.SelectionChanged += OnFoldersSelectionChanged;
            }
        }

        private void OnFoldersGetStateImage(object sender, GetStateImageEventArgs e)
        {
            var folderId = e.Node.GetValue("Id");
            if (folderId == null)
            {
                return;
            }

            // The Id field is expected to hold a long, and nodes with a null Id get no state
            // image.
            var id = (long)folderId;
            if (this.itemImageIndexs.ContainsKey(id))
            {
                e.NodeImageIndex = this.itemImageIndexs[id];
            }
        }

        private void OnFolderChangeText(NavigationItemFolderInfo item, string text)
        {
            this.SafeInvoke(c =>
            {
                item.Text = text;
                // The list is refreshed so that the tree shows the new text.
                this.folders.RefreshDataSource();
            }, true);
        }
    }
}
