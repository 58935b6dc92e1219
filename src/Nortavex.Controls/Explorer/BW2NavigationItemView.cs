/*
 * Hosts a business item from the browser library as a child control that fills its parent, and
 * exposes that item's first tree grid to callers. Callers use the grid to read the business object
 * GUID and ID column, to get or set the SQL filter, to refresh data and to get a menu provider.
 * Init must run before Show, because Show reads info.Item and Init registers the view with the
 * interactive context. Show also subscribes to the grid's popup menu event, and disposal removes
 * that subscription and disposes the interactive context.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using DevExpress.XtraEditors;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.BW2Control;
using Nortavex.Controls.MenuActions;
using Nortavex.DocumentServer;
using Nortavex.Utils;

namespace Nortavex.Controls.Explorer
{
    public class BW2NavigationItemView : FormHostControl, IBW2NavigationItemView
    {
        private BW2NavigationItemViewInfo info;
        private TreeGrid activeTreeGrid;
        /// <summary>
        /// Taken from the container in the constructor. Popup item building and every added menu
        /// action run through it, and it is disposed together with the view.
        /// </summary>
        private readonly IInteractiveContext interactiveContext;

        public BW2NavigationItemView()
        {
            interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
        }

        public void Init(BW2NavigationItemViewInfo info)
        {
            this.info = info;
            interactiveContext.SetComponent(this);
        }

        public void Show(Control parent)
        {
            Dock = DockStyle.Fill;
            Parent = parent;
            ShowItem(info.Item);

            // Only the first TreeGrid among the hosted controls becomes active. When there is
            // none, every grid-related member returns null or does nothing.
            var treeGridList = GetControls().OfType<TreeGrid>().ToList();
            activeTreeGrid = treeGridList.FirstOrDefault();
            if (activeTreeGrid == null) return;
            // Search focus is set only when the item hosts exactly one grid. With several grids
            // the first is still active, but none gets focus.
            if (treeGridList.Count == 1) activeTreeGrid.SetFocusToLocalSearch();
            activeTreeGrid.ShowPopupMenu += OnTreeGridShowPopupMenu;
        }

        public string GetBusinessObjectGuid()
        {
            return activeTreeGrid?.BusinessObjectGUID;
        }

        public string GetIdColumn()
        {
            return activeTreeGrid?.IDColumn;
        }

        public IMenuProvider GetMenuProvider()
        {
            // The item's own menu provider takes precedence. A grid-based provider is built only
            // when the grid has ribbon menu keys; otherwise the result is null.
            var menuProvider = info.Item.GetMenuProvider();
            if (menuProvider != null)
                return menuProvider;
            if (activeTreeGrid != null && !activeTreeGrid.RibbonMenuKeys.IsEmpty())
                return new TreeGridMenuProvider(activeTreeGrid);

            return null;
        }

        public void Close()
        {
            info.Item.Close();
            Parent = null;
            Dispose();
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // Managed cleanup runs only for explicit disposal, such as the Dispose call in Close,
            // and only after base disposal.
            if (!disposing) return;

            interactiveContext.Dispose();
            if (activeTreeGrid == null) return;
            activeTreeGrid.ShowPopupMenu -= OnTreeGridShowPopupMenu;
        }

        private void OnTreeGridShowPopupMenu(TreeGrid sender, TreeGrid.OnShowPopupMenu args)
        {
            ICollection<PopupMenuItemInfo> popupMenuItems = null;

            // ToList enumerates the delegate's sequence inside the interactive call, so the items
            // are produced while the context is active.
            interactiveContext.ExecuteAsInteractive(i => popupMenuItems = info.GetPopupMenuItemsFunc(i, args.BOID).ToList());

            if (popupMenuItems.IsEmpty()) return;
            args.MenuBar.AddSeparator();
            foreach (var item in popupMenuItems)
            {
                // An existing menu with the same key is removed first. Each popup display adds the
                // items again, so without this, repeated popups would meet the key that is already
                // there.
                if (info.Item.Menus.KeyExists(item.Key))
                    info.Item.Menus[item.Key].Remove();
                var menuItem = info.Item.Menus.Add(item.Key, item.TranslationKey, item.ImageName, "");
                // Each click runs the item's asynchronous action inside the interactive context,
                // not at the time the menu is built.
                menuItem.OnClick += async (s, e) => await interactiveContext.ExecuteAsInteractiveAsync(async (i) => await item.Action(i));
                args.MenuBar.Add(menuItem);
            }
        }

        public IMenuActionsController GetMenuActionsController()
        {
            return info.Controller;
        }

        public void ItemRefresh()
        {
            activeTreeGrid?.RefreshData();
        }

        public string GetWhereSql()
        {
            // The result is null when there is no grid or when the grid does not implement the
            // updatable grid info interface.
            return (activeTreeGrid as OblaTec.BW2Browser.Infos.IUpdatableGridInfo)?.SqlWhere;
        }

        public void SetWhereSql(string sql)
        {
            activeTreeGrid?.SetSQLWhere(sql);
        }
    }

    public class BW2NavigationItemViewInfo
    {
        public BusinessItem Item { get; set; }
        /// <summary>
        /// Receives the interactive context and the BOID of the row the popup belongs to, and
        /// returns the extra items to append after a separator.
        /// </summary>
        public Func<IInteractive, long, IEnumerable<PopupMenuItemInfo>> GetPopupMenuItemsFunc { get; set; }
        public IMenuActionsController Controller { get; set; }
    }
}
