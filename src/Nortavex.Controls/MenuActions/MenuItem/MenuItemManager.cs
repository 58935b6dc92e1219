/*
 * Keeps a MenuActionsControl in step with a menu provider. SetMenuActions swaps in the provider
 * and controller, moves the MenuChanged subscription to the new provider and forces a refresh.
 * Each refresh goes through a DebouncedTaskRunner. It reads a snapshot of the enabled menu
 * actions, then through the control's SafeInvoke clears the snapshot if any item is disposed and
 * compares the tree hash. If the tree changed, it rebuilds the pages through the supplied
 * function, lets the provider post-process them, pushes them to the control and reapplies the
 * controller's saved layout. The customization dialog saves its layout through SaveLayout.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Controls.Helpers;
using Nortavex.Utils;

namespace Nortavex.Controls.MenuActions.MenuItem
{

    internal class MenuItemManager : IMenuItemsProvider
    {

        private readonly MenuActionsControl control;
        /// <summary>
        /// Called with this manager as the provider, so the page builder can read GetMenuItems and
        /// GetChildren.
        /// </summary>
        private readonly Func<IMenuItemsProvider, IEnumerable<MenuActionsPageInfo>> getMenuActionsPagesFunc;

        private readonly IMenuItemInfo fullCollapseInfo;
        private readonly IMenuItemInfo fullExpandInfo;
        private readonly IMenuItemInfo collapseInfo;
        private readonly IMenuItemInfo expandInfo;

        /// <summary>
        /// Every Refresh request goes through this runner rather than doing its work inline.
        /// </summary>
        private readonly DebouncedTaskRunner debouncedTaskRunner;

        private IMenuProvider menuProvider;
        private IMenuActionsController controller;
        /// <summary>
        /// Hash of the last rebuilt tree. Null means the next refresh rebuilds even if the items
        /// are unchanged.
        /// </summary>
        private int? hashCode;

        private ICollection<OblaTec.BW2Browser.Tools.MenuItem> menuItems;
        /// <summary>
        /// The last built pages. SaveLayout reuses them to rebuild the control without asking the
        /// provider again.
        /// </summary>
        private ICollection<MenuActionsPageInfo> pages;

        public MenuItemManager(MenuActionsControl control, Func<IMenuItemsProvider, IEnumerable<MenuActionsPageInfo>> getMenuActionsPagesFunc, IMenuItemInfo fullCollapseInfo, IMenuItemInfo fullExpandInfo, IMenuItemInfo collapseInfo, IMenuItemInfo expandInfo)
        {
          this.control = control;

          this.getMenuActionsPagesFunc = getMenuActionsPagesFunc;

          this.fullCollapseInfo = fullCollapseInfo;
          this.fullExpandInfo = fullExpandInfo;
          this.collapseInfo = collapseInfo;
          this.expandInfo = expandInfo;

          // Customization is turned on with popup editing, link customization and sub-items turned
          // off. The stock dialog is replaced in OnControlCustomizationFormShowing.
          this.control.AllowCustomization = true;
          this.control.OptionsCustomizationForm.AllowEditBarItemPopups = false;
          this.control.OptionsCustomizationForm.AllowLinkCustomization = false;
          this.control.OptionsCustomizationForm.AllowBarSubItems = false;
          this.control.CustomizationFormShowing += OnControlCustomizationFormShowing;

          debouncedTaskRunner = new DebouncedTaskRunner(500, 5000);
        }

        public void SetMenuActions(IMenuActionsController controller, IMenuProvider menuProvider)
        {
            pages = null;
            this.controller = controller;

            // The old provider is unsubscribed first so its changes no longer trigger refreshes.
            // The new provider is subscribed only after the forced refresh has been requested.
            if (this.menuProvider != null)
                this.menuProvider.MenuChanged -= OnMenuProviderMenuChanged;

            this.menuProvider = menuProvider;

            Refresh(true);

            if (this.menuProvider != null)
                this.menuProvider.MenuChanged += OnMenuProviderMenuChanged;
        }

        public IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> GetMenuItems() => menuItems;

        public OblaTec.BW2Browser.Tools.MenuItem GetActual(OblaTec.BW2Browser.Tools.MenuItem item)
        {
            // Maps a possibly stale item to the current one with the same FullKey. If there are no
            // current items or no match, the passed item is returned.
            if (menuItems.IsEmpty()) return item;

            return GetItemByFullKey(menuItems, item.FullKey) ?? item;
        }

        /// <summary>
        /// A null menu item gives null rather than an empty sequence.
        /// </summary>
        public IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> GetChildren(OblaTec.BW2Browser.Tools.MenuItem menuItem) => menuItem?.GetChildren()?.GetMenuActions();

      private void OnControlCustomizationFormShowing(object sender, DevExpress.XtraBars.Ribbon.CustomizationFormShowingEventArgs e)
        {
            var control = sender as MenuActionsControl;
            // SaveLayout becomes the dialog's OK callback, so saved edits are persisted and
            // applied.
            e.CustomizationForm = new MenuActionsCustomizationForm(control, SaveLayout, fullCollapseInfo, fullExpandInfo, collapseInfo, expandInfo);
        }

        /// <summary>
        /// Provider changes use a non-forced refresh, so an unchanged tree hash skips the rebuild.
        /// </summary>
        private void OnMenuProviderMenuChanged(object sender, EventArgs args) => Refresh(false);

        private void Refresh(bool isForce)
        {
            debouncedTaskRunner.Execute(
                () => Task.CompletedTask,
                () =>
                {
                    // Clearing the stored hash makes RefreshMenuItems rebuild even when the items
                    // hash the same as before.
                    if (isForce)
                        hashCode = null;

                    try
                    {

                        // A null provider gives an empty list. ToList takes a snapshot, so hashing
                        // and lookups all see the same items.
                        menuItems = (menuProvider?.GetMenus() ?? Enumerable.Empty<OblaTec.BW2Browser.Tools.MenuItem>()).GetMenuActions().ToList();
                    }
                    catch (BW2CancelledException)
                    {
                        // On cancellation, the previous menuItems and pages stay in place and the
                        // control is not touched.
                        return Task.CompletedTask;
                    }

                    control.SafeInvoke(c =>
                    {
                        // If any of the menu items are disposed, assume this object is in a dead end state.
                        if (menuItems.IsAnyDisposed())
                            menuItems = Array.Empty<OblaTec.BW2Browser.Tools.MenuItem>();

                        RefreshMenuItems();
                    }, true);

                    return Task.CompletedTask;
                });
        }

        private void RefreshMenuItems()
        {
            var hashCode = menuItems.GetItemsHashCode();
            // An unchanged tree skips the rebuild entirely, including the layout reapply.
            if (hashCode == this.hashCode) return;

            pages = getMenuActionsPagesFunc(this)?.ToList() ?? new List<MenuActionsPageInfo>();

            if (menuProvider is IMenuProcessor menuProcessor)
                menuProcessor.MenuPagesPostProcessing(pages);

            // An empty page list is pushed only when there is no provider. With a provider, an
            // empty result leaves the current actions shown, but its hash is still stored.
            if (pages.Count != 0 || menuProvider == null)
                control.RefreshActions(pages);

            this.hashCode = hashCode;

            if (controller == null) return;

            // After each rebuild the saved layout is reapplied, so user customizations survive a
            // menu change.
            var layout = controller.LoadLayout();
            if (layout == null) return;

            control.ApplyCustomizationLayout(layout);
        }

        private OblaTec.BW2Browser.Tools.MenuItem GetItemByFullKey(IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> menuItems, string fullKey)
        {
            if (menuItems.IsEmpty()) return null;

            foreach (var menuItem in menuItems)
            {
                if (menuItem.FullKey == fullKey)
                    return menuItem;

                // This recursion uses the unfiltered children, unlike FindMenuItem, so disabled
                // items can be found too.
                var childMenuItem = GetItemByFullKey(menuItem.GetChildren(), fullKey);
                if (childMenuItem == null) continue;

                return childMenuItem;
            }

            return null;
        }

        private void SaveLayout(MenuActionsCustomizationLayout layout)
        {
            // The layout is persisted only when a controller is set. The control is then rebuilt
            // from the cached pages before the layout is applied on top of the new actions.
            if (controller != null)
              controller.SaveLayout(layout);

          control.RefreshActions(pages);
            control.ApplyCustomizationLayout(layout);
        }
    }
}
