/*
 * Builds a DevExpress tile navigation pane from menu data: categories become tiles in the default
 * category, with their navigation groups as sub-items, and actions become right-aligned buttons,
 * either plain buttons with badges or drop-down categories of action items. SetMenu does the
 * building, hooks selection and creates the adorner manager that draws badges, so RefreshBadges
 * does nothing before it runs. Elements are mapped back to their info objects, so selection raises
 * OnItemSelected with the entity and clicks raise OnActionClick with the action info. Grouped
 * action items can later be added or removed by key.
 */
using OblaTec.BW2Browser;
using DevExpress.Utils.VisualEffects;
using DevExpress.XtraBars.Navigation;
using DevExpress.XtraEditors;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Utils;

namespace Nortavex.Controls.Explorer
{
    internal class MainMenuControl : TileNavPane, IMainMenu
    {
        /// <summary>
        /// Maps each category tile and group sub-item to its info; only elements in here raise
        /// OnItemSelected.
        /// </summary>
        private readonly IDictionary<TileNavElement, MainMenuEntity> elements = new Dictionary<TileNavElement, MainMenuEntity>();
        /// <summary>
        /// Every badge created for an action button, whether or not it is currently shown;
        /// RefreshBadges reconciles the adorner with this set.
        /// </summary>
        private readonly HashSet<TileNavBadge> badges = new HashSet<TileNavBadge>();
        private IDictionary<string, TileNavCategory> mainMenuActionGroups = new Dictionary<string, TileNavCategory>();
        /// <summary>
        /// Action-group drop-downs mapped to their info, used to swap between ActiveImage and Image
        /// as the drop-down opens and closes.
        /// </summary>
        private IDictionary<NavElement, MainMenuActionGroupInfo> dropDownItems = new Dictionary<NavElement, MainMenuActionGroupInfo>();
        /// <summary>
        /// Grouped action items keyed by info key across all groups, so a key can be used only once
        /// in the whole menu.
        /// </summary>
        private IDictionary<string, TileNavItem> mainMenuActionItems = new Dictionary<string, TileNavItem>();
        private AdornerUIManager adornerUIManager;

        public event Action<MainMenuEntity> OnItemSelected;
        public event Action<MainMenuActionItemInfo> OnActionClick;
        
        /// <summary>
        /// The action item whose key is "Search", captured by SetActions; null if there was none.
        /// </summary>
        private MainMenuActionItemInfo SearchActionItemInfo { get; set; }

        public void SetMenu(ICollection<MainMenuCategoryInfo> categories, ICollection<IMainMenuAction> actions)
        {
            SetCategories(categories);
            SetActions(actions);
            SelectedElementChanged += OnSelectedElementChanged;

            adornerUIManager = new AdornerUIManager();
            // The adorner manager is attached to whichever form contains the control at this
            // point.
            adornerUIManager.Owner = (System.Windows.Forms.ContainerControl)FindForm();
            adornerUIManager.Show();
            RefreshBadges();
        }

        public void SelectItem(MainMenuEntity entity)
        {
            // Batches the selection change into one update; the finally block ends it on the early
            // return as well.
            BeginUpdate();
            try
            {
                if (entity == null)
                {
                    SelectedElement = null;
                    return;
                }

                // Finds the element mapped to this entity using ==; when none matches,
                // FirstOrDefault gives null and the selection is cleared.
                SelectedElement = elements
                    .Where(i => i.Value == entity)
                    .Select(i => i.Key)
                    .FirstOrDefault();
            }
            finally
            {
                EndUpdate();
            }
        }

        public void AddGroupedAction(MainMenuActionItemInfo info, string groupKey)
        {
            // An unknown group key is ignored silently.
            if (!mainMenuActionGroups.TryGetValue(groupKey, out TileNavCategory mainMenuActionGroup))
                return;

            AddGroupItem(mainMenuActionGroup, info);
        }

        public void AddAction(int index, MainMenuActionItemInfo info)
        {
            NavButton button = new NavButton();
            button.ElementClick += (s, e) => OnActionClick.Invoke(info);

            ITileNavButton tileNavButton = button;

            // The badge is only registered here; it appears once RefreshBadges finds a BadgeCount
            // on the info.
            TileNavBadge badge = new TileNavBadge(this, button, info);
            badges.Add(badge);

            tileNavButton.Alignment = NavButtonAlignment.Right;
            tileNavButton.Caption = info.Text;
            tileNavButton.Glyph = info.Image;

            Buttons.Insert(index, tileNavButton);
        }

        public void RemoveGroupedAction(string key, string groupKey)
        {
            if (!mainMenuActionGroups.TryGetValue(groupKey, out TileNavCategory mainMenuActionGroup))
                return;

            RemoveGroupItem(mainMenuActionGroup, key);
        }

        public void RefreshBadges()
        {
            if (adornerUIManager == null)
                return;

            // Recalculates the pane layout for the current bounds before any badge is refreshed.
            ViewInfo.Calc(Bounds);

            // Walks backwards so RemoveAt does not shift elements still to be visited.
            for (int i = adornerUIManager.Elements.Count - 1; i >= 0; i--)
            {
                var badge = adornerUIManager.Elements[i] as TileNavBadge;
                if (badge == null) continue;

                // HashSet.TryGetValue swaps in the stored instance; adorner badges not in the set,
                // or whose count is null, are taken off, and the rest are updated. For example,
                // with badge A counting 3 and badge B null both shown, B is removed and A
                // refreshed.
                if (!badges.TryGetValue(badge, out badge)) 
                    adornerUIManager.Elements.RemoveAt(i);
                else if (!badge.Info.BadgeCount.HasValue)
                    adornerUIManager.Elements.RemoveAt(i);
                else
                    badge.RefreshItem();
            }

            // Adds badges that now have a count but are not shown yet; ToList fixes the selection
            // before Elements is changed.
            foreach (TileNavBadge it in badges.Where(i => i.Info.BadgeCount.HasValue && !adornerUIManager.Elements.Contains(i)).ToList())
            {
                it.RefreshItem();
                adornerUIManager.Elements.Add(it);
            }

            adornerUIManager.Refresh();
        }

        public Task OpenSearchMenu(IInteractive interactive)
        {
            // Without a Search action there is nothing to open, so a completed task is returned.
            if (SearchActionItemInfo == null) return Task.CompletedTask;
            return SearchActionItemInfo.Action(interactive);
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // Managed resources are released only on explicit disposal; finalization stops after
            // the base call.
            if (!disposing) return;

            adornerUIManager?.Dispose();
            adornerUIManager = null;

            foreach (var b in badges)
                b.Dispose();

            badges.Clear();
            elements.Clear();
            mainMenuActionGroups.Clear();
            dropDownItems.Clear();
            mainMenuActionItems.Clear();
        }

        protected override void OnDropDownShown(NavElement element)
        {
            base.OnDropDownShown(element);

            // Only action-group drop-downs are in dropDownItems; other elements keep their image.
            if (!dropDownItems.TryGetValue(element, out var info)) return;

            // Without an ActiveImage the normal image stays while the drop-down is open.
            if (info.ActiveImage == null) return;
            element.ImageOptions.Image = info.ActiveImage;
        }

        protected override void OnDropDownHidden(NavElement element)
        {
            base.OnDropDownHidden(element);

            if (!dropDownItems.TryGetValue(element, out var info)) return;

            // Restores the normal image, whether or not an active one was shown.
            element.ImageOptions.Image = info.Image;
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // The layout is recalculated and the badges refreshed on every resize.
            RefreshBadges();
        }

        private void OnSelectedElementChanged(object sender, TileNavElementEventArgs e)
        {
            // Without subscribers nothing is looked up.
            if (OnItemSelected == null) return;

            MainMenuEntity entity = null;
            if (e.Element != null)
                elements.TryGetValue(e.Element, out entity);

            // Clearing the selection or choosing an unmapped element, such as an action item,
            // raises nothing.
            if (entity == null) return;

            // The handler is detached while subscribers run, so selection changes they make, for
            // example through SelectItem, do not raise OnItemSelected again; finally reattaches it
            // even if a subscriber throws.
            SelectedElementChanged -= OnSelectedElementChanged;
            try
            {
                OnItemSelected(entity);
            }
            finally
            {
                SelectedElementChanged += OnSelectedElementChanged;
            }
        }

        private void SetCategories(IEnumerable<MainMenuCategoryInfo> infos)
        {
            if (infos.IsEmpty()) return;

            foreach (MainMenuCategoryInfo info in infos)
            {
                TileItemElement textElement = new TileItemElement();
                textElement.Text = info.Text;
                textElement.ImageOptions.Image = info.Image;

                TileNavItem navItem = new TileNavItem();
                navItem.Caption = info.Text;

                navItem.Tile.Elements.Add(textElement);
                DefaultCategory.Items.Add(navItem);

                // Group sub-items hang under this tile and are registered in elements too, so
                // selecting one reports the group info.
                SetGroups(info.Groups, navItem);

                elements.Add((TileNavElement)navItem, (MainMenuEntity)info);
            }
        }

        private void SetGroups(IEnumerable<NavigationGroupInfo> groups, TileNavItem item)
        {
            if (groups.IsEmpty()) return;

            foreach (NavigationGroupInfo info in groups)
            {
                TileItemElement textElement = new TileItemElement();
                textElement.Text = info.Text;
                textElement.ImageOptions.Image = info.SmallImage;

                TileNavSubItem subItem = new TileNavSubItem();
                subItem.Caption = info.Text;

                subItem.Tile.Elements.Add(textElement);
                item.SubItems.Add(subItem);

                elements.Add((TileNavElement)subItem, (MainMenuEntity)info);
            }
        }

        private void SetActions(ICollection<IMainMenuAction> actions)
        {
            if (actions.IsEmpty()) return;

            foreach (IMainMenuAction action in actions)
            {
                ITileNavButton navButton = null;

                // Plain action items become buttons with badges, action groups become drop-down
                // categories, and any other action type throws ArgumentOutOfRangeException.
                switch (action)
                {
                    case MainMenuActionItemInfo info:
                        navButton = new NavButton();
                        NavButton btn = navButton as NavButton;
                        btn.ElementClick += (s, e) => OnActionClick.Invoke(info);

                        TileNavBadge badge = new TileNavBadge(this, btn, info);
                        badges.Add(badge);

                        // If several items use this key, the last one is kept for OpenSearchMenu.
                        if (info.Key == "Search")
                            SearchActionItemInfo = info;

                        break;
                    case MainMenuActionGroupInfo groupInfo:
                        navButton = new TileNavCategory();
                        TileNavCategory mainMenuActionGroup = navButton as TileNavCategory;

                        // Dictionary.Add throws on a repeated group key.
                        mainMenuActionGroups.Add(groupInfo.Key, mainMenuActionGroup);
                        dropDownItems.Add(mainMenuActionGroup, groupInfo);

                        foreach (MainMenuActionItemInfo item in groupInfo.Items)
                            AddGroupItem(mainMenuActionGroup, item);

                        break;
                    default:
                        throw new ArgumentOutOfRangeException(nameof(action));
                }

                // Common to both kinds: right-aligned, captioned and appended after earlier
                // actions.
                navButton.Alignment = NavButtonAlignment.Right;
                navButton.Caption = action.Text;
                navButton.Glyph = action.Image;

                Buttons.Add(navButton);
            }
        }

        private void AddGroupItem(TileNavCategory category, MainMenuActionItemInfo info)
        {
            TileNavItem item = new TileNavItem();
            item.Caption = info.Text;
            item.ImageOptions.Image = info.Image;
            // The click handler captures this info, so clicking raises OnActionClick with it.
            item.ElementClick += (s, e) => OnActionClick.Invoke(info);

            TileItemElement element = new TileItemElement();
            element.Text = info.Text;
            element.Image = info.Image;

            item.Tile.Elements.Add(element);
            category.Items.Add(item);

            // Registered by key so RemoveGroupedAction can find it; a repeated key throws.
            mainMenuActionItems.Add(info.Key, item);
        }

        private void RemoveGroupItem(TileNavCategory category, string key)
        {
            // The item is looked up by key alone, in the map shared by all groups, and an unknown
            // key is ignored.
            if (!mainMenuActionItems.TryGetValue(key, out TileNavItem item))
                return;

            item.Tile.Elements.Clear();
            category.Items.Remove(item);

            mainMenuActionItems.Remove(key);
        }
    }
}
