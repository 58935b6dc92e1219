using Nortavex.Controls.Explorer;
using DevExpress.XtraEditors;
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Nodes;

namespace Nortavex.Controls.CRM.Documents
{
	/// <summary>
	/// The navigation bread line provider for work with folders hierarchy from <see cref="ItemFoldersControl"/> folders collection
	/// </summary>
	internal class FolderNavigationBreadLineProvider
	{
		/// <summary>
		/// The DevExpress tree inside itemFoldersControl. Folder selection and node data are read
		/// from it directly, while selection changes are pushed through itemFoldersControl.
		/// </summary>
		private TreeList foldersControl;

		private ItemFoldersControl itemFoldersControl;

		/// <summary>
		/// The navigation bread line control.
		/// </summary>
		private BreadCrumbEdit breadCrumbEdit;

		/// <summary>
		/// Current status of events that require processing between bread line and folder control.
		/// </summary>
		private bool ProcessChangedEvent;

		/// <summary>
		/// The current folder id of selected bread node or folder.
		/// </summary>
		private long selectedId;

		/// <summary>
		/// Occurs when selection reset is required.
		/// </summary>
		internal event EventHandler ResetSelection;

		/// <summary>
		/// The dictionary of all bread nodes.
		/// </summary>
		public IDictionary<long, BreadCrumbNode> AllBreadNodes { get; set; } = new Dictionary<long, BreadCrumbNode>();

		/// <summary>
		/// Supplies the root image for the bread line, so Init must run before
		/// TransformFoldersToBreadNodes.
		/// </summary>
		private DocumentExplorerViewInfo docInfoView;

		/// <summary>
		/// Rebuilt on every refresh. The root glyph click selects this instance, so it must be the
		/// node currently in the bread line.
		/// </summary>
		private BreadCrumbNode rootNode;

		public FolderNavigationBreadLineProvider() {   }

		/// <summary>
		/// Initialize <see cref="FolderNavigationBreadLineProvider"/> instance.
		/// </summary>
		/// <param name="breadCrumbEdit">The bread crumb control.</param>
		/// <param name="docInfoView">The document explorer view information.</param>
		public void Init(BreadCrumbEdit breadCrumbEdit, DocumentExplorerViewInfo docInfoView)
		{
			// Init must run before any subscribe or refresh call, since those read breadCrumbEdit.
			this.breadCrumbEdit = breadCrumbEdit;
			// Starts enabled so the first selection change on either side is handled.
			ProcessChangedEvent = true;
			selectedId = 0;
			this.docInfoView = docInfoView;
			// Handlers are removed when the bread line's parent is disposed, so neither control
			// calls into this provider afterwards. breadCrumbEdit must already have a parent here.
			breadCrumbEdit.Parent.Disposed += Parent_Disposed;
		}

		/// <summary>
		/// Must be called before SubscribeFoldersEvents, a refresh or any selection change, because
		/// those use both fields.
		/// </summary>
		internal void SetFolderControl(ItemFoldersControl folderControl)
		{
			itemFoldersControl = folderControl;
			foldersControl = folderControl.GetFoldersControl();
		}

		private void Parent_Disposed(object sender, EventArgs e)
		{
			UnSubscribeEvents();
			UnSubscribeFoldersEvents();
		}

		/// <summary>
		/// Changes the selected node on the bread crumb bar.
		/// </summary>
		/// <param name="selectedNode">The selected node.</param>
		private void BreadChangeNodeProcessing(BreadCrumbNode selectedNode)
		{
			// Guard against re-entry: changing the folder selection below raises OnFolderSelected,
			// which would otherwise write back to the bread line.
			if (!ProcessChangedEvent) { return; }

			try
			{
				ProcessChangedEvent = false;

				// The handler is detached as well as guarded, so the folder event cannot loop
				// back. The finally block always reattaches it, even if selection throws.
				itemFoldersControl.OnFolderSelected -= FolderControl_SelectionChanged;

				// A null node maps to id 0, which clears the folder selection.
				selectedId = selectedNode != null ? Convert.ToInt64(selectedNode.Value) : 0;
				UpdateFolderSelectedNode();
			}
			finally
			{
				ProcessChangedEvent = true;
				itemFoldersControl.OnFolderSelected += FolderControl_SelectionChanged;
			}
		}

		/// <summary>
		/// Synchronizes the bread nodes with the folder tree nodes from the corresponding <see cref="ItemFoldersControl"/>.
		/// </summary>
		public void RefreshBreadNodesFromFolderControl()
		{
			TransformFoldersToBreadNodes();
		}

		/// <summary>
		/// Subscribes to events of the bread line.
		/// </summary>
		public void SubscribeEvents()
		{
			this.breadCrumbEdit.SelectedNodeChanged += BreadCrumbEdit_SelectedNodeChanged;
			this.breadCrumbEdit.Properties.RootGlyphClick += Properties_RootGlyphClick;
		}

		/// <summary>
		/// Unsubscribes from events of the bread line.
		/// </summary>
		public void UnSubscribeEvents()
		{
			this.breadCrumbEdit.SelectedNodeChanged -= BreadCrumbEdit_SelectedNodeChanged;
			this.breadCrumbEdit.Properties.RootGlyphClick -= Properties_RootGlyphClick;
		}

		/// <summary>
		/// Subscribes to events of the folder tree control.
		/// </summary>
		public void SubscribeFoldersEvents()
		{
			this.itemFoldersControl.OnFolderSelected += FolderControl_SelectionChanged;
		}

		/// <summary>
		/// Unsubscribes from events of the folder tree control.
		/// </summary>
		public void UnSubscribeFoldersEvents()
		{
			this.itemFoldersControl.OnFolderSelected -= FolderControl_SelectionChanged;
		}

		private void BreadCrumbEdit_SelectedNodeChanged(object sender, BreadCrumbSelectedNodeChangedEventArgs e)
		{
			BreadChangeNodeProcessing(e.NewNode);
		}

		/// <summary>
		/// Refresh <see cref="selectedId"/> on <see cref="ItemFoldersControl"/>
		/// </summary>
		private void UpdateFolderSelectedNode()
		{
			// Id 0 is used for the root and means no folder.
			if (selectedId != 0)
			{
				itemFoldersControl.SelectNodeById(selectedId);
			}
			else
			{
				itemFoldersControl.ClearSelection();
			}
		}

		/// <summary>
		/// Changes the selected node on the folder tree.
		/// </summary>
		/// <param name="e">The event args.</param>
		private void FolderControl_SelectionChanged(NavigationItemFolderInfo e)
		{
			// Mirrors the guard in BreadChangeNodeProcessing for the opposite direction.
			if (!ProcessChangedEvent) { return; }

			try
			{
				ProcessChangedEvent = false;

				breadCrumbEdit.SelectedNodeChanged -= BreadCrumbEdit_SelectedNodeChanged;

				// Only the first selected folder counts. An empty selection maps to 0, and the
				// "Id" column value must convert to long.
				selectedId = foldersControl.Selection.Any() ? Convert.ToInt64(foldersControl.Selection[0].GetValue("Id")) : 0;
				UpdateBreadSelectedNode();
			}
			finally
			{
				ProcessChangedEvent = true;
				breadCrumbEdit.SelectedNodeChanged += BreadCrumbEdit_SelectedNodeChanged;
			}
		}

		/// <summary>
		/// Refresh <see cref="selectedId"/> on BreadCrumbControl
		/// </summary>
		private void UpdateBreadSelectedNode()
		{
			if (!AllBreadNodes.TryGetValue(selectedId, out var newSelectedNode) && breadCrumbEdit.SelectedNode == newSelectedNode)
			{
				return;
			}

			if (newSelectedNode != null)
			{
				breadCrumbEdit.SelectedNode = newSelectedNode;
			}
			else
			{
				// Falls back to the first top-level bread node, which after a refresh is the root
				// node.
				breadCrumbEdit.SelectedNode = breadCrumbEdit.Properties.Nodes[0];
			}
		}

		/// <summary>
		/// Transform folder tree nodes to BreadCrumbNodeCollection
		/// </summary>
		private void TransformFoldersToBreadNodes()
		{
			// Cleared first because CreateNodesRecur uses Add, which throws on an id that is
			// already present.
			AllBreadNodes.Clear();

			// Value 0 matches the id that means no folder, so the root stands for an empty
			// selection.
			rootNode = new BreadCrumbNode
			{
				Caption = "Root",
				Value = 0,
				ShowCaption = false,
				Image = docInfoView.BreadRootImage
			};

			BreadCrumbNodeCollection breadTreeNodes = new BreadCrumbNodeCollection();

			// Only level 0 nodes are passed in. Children are reached by the recursion, so each
			// folder is added once.
			IEnumerable<TreeListNode> rootFolderList = foldersControl.Nodes.Where(w => w.Level == 0);

			if (rootFolderList != null)
			{
				List<TreeListNode> rootFolders = rootFolderList.ToList();
				breadTreeNodes.AddRange(CreateNodesRecur(rootFolders));
			}

			// Replacing the nodes and setting SelectedNode raise SelectedNodeChanged. The flag
			// keeps those changes from being pushed back to the folder tree.
			ProcessChangedEvent = false;
			rootNode.ChildNodes.AddRange(breadTreeNodes);
			breadCrumbEdit.Properties.RootGlyph = docInfoView.BreadRootImage;
			breadCrumbEdit.Properties.ShowRootGlyph = true;
			breadCrumbEdit.Properties.Nodes.Clear();
			breadCrumbEdit.Properties.Nodes.Add(rootNode);
			// Restores the previous selection by looking up the stored id as text in the rebuilt
			// nodes.
			var findNode = breadCrumbEdit.Properties.Nodes.FindNode(selectedId.ToString(), true);
			breadCrumbEdit.SelectedNode = findNode;
			ProcessChangedEvent = true;
		}

		public NavigationItemFolderList GetNavigationItemFolderList()
		{
			// A null source returns null here. A source of another type also ends as null through
			// the as cast.
			if (foldersControl.DataSource == null)
			{
				return null;
			}

			return foldersControl.DataSource as NavigationItemFolderList;
		}

		public IEnumerable<NavigationItemFolderInfo> GetNavigationRootFolders()
		{
			var list = new NavigationItemFolderList();
			foreach (TreeListNode item in foldersControl.Nodes)
			{
				// Covers only top-level nodes. An entry is null where the record is not a
				// NavigationItemFolderInfo.
				list.Add(foldersControl.GetDataRecordByNode(item) as NavigationItemFolderInfo);
			}

			return list;
		}

		private void Properties_RootGlyphClick(object sender, EventArgs e)
		{
			// Selecting the root raises SelectedNodeChanged, which maps to id 0 and clears the
			// folder selection. ResetSelection then lets subscribers reset their own state.
			breadCrumbEdit.SelectedNode = rootNode;
			ResetSelection?.Invoke(this, EventArgs.Empty);
		}

		private BreadCrumbNodeCollection CreateNodesRecur(List<TreeListNode> ds)
		{
			BreadCrumbNodeCollection result = new BreadCrumbNodeCollection();
			foreach (var node in ds)
			{
				var tag = foldersControl.GetDataRecordByNode(node);

				var userNode = new BreadCrumbNode
				{
					Caption = node.GetDisplayText("Text"),
					Value = node.GetValue("Id"),
					Tag = tag
				};

				// The unboxing cast needs the "Id" value to be a boxed long; any other numeric
				// type throws InvalidCastException. A duplicate id throws ArgumentException.
				AllBreadNodes.Add((long)userNode.Value, userNode);

				if (node.Nodes.Any())
				{
					userNode.ChildNodes.AddRange(CreateNodesRecur(node.Nodes.ToList()));
				}

				result.Add(userNode);
			}

			return result;
		}
	}
}
