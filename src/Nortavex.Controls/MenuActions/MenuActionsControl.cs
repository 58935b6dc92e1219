/*
 * A DevExpress ribbon that builds its pages, groups and bar items from menu-action descriptions,
 * applies a saved visibility layout to them, and also lets callers add and remove pages, groups
 * and items one at a time through IRibbon. CustomRibbonViewInfo is plugged in through
 * CreateViewInfo and supplies two replacements: a group layout calculator that keeps small groups
 * and groups marked non-reducible from being reduced, and a quick access toolbar view info that
 * lets every toolbar item show its text. Init must come first, because ApplyCustomizationLayout
 * and the button click handlers go through the stored interactive context. RefreshActions rebuilds
 * everything and drops the stored layout. GetMenuActionsCustomizationLayout and
 * ApplyCustomizationLayout then match layout entries to ribbon elements by name.
 */
using OblaTec.BW2Browser;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraBars.Ribbon.ViewInfo;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace Nortavex.Controls.MenuActions
{

    #region Ribbon

    class CustomRibbonPageGroupComplexLayoutCalculator : RibbonPageGroupComplexLayoutCalculator
    {
        public CustomRibbonPageGroupComplexLayoutCalculator(IRibbonGroupInfo groupInfo) : base(groupInfo)
        { }

        /// <summary>
        /// No items gives 0 at once. Groups with one or two items, and groups whose
        /// MenuActionsGroup has AllowReduce set to false, give 1 and skip the base reduction. A
        /// null AllowReduce, like any other case, falls through to the base calculator.
        /// </summary>
        protected override int Reduce()
        {
            if (GroupInfo.Items.Count == 0)
            {
                return 0;
            }

            RibbonPageGroupViewInfo gpoupViewInfo = GroupInfo as RibbonPageGroupViewInfo;

            if (gpoupViewInfo == null)
            {
                return base.Reduce();
            }

            if (GroupInfo.Items.Count < 3)
            {
                return 1;
            }

            // AllowReduce is read from the MenuActionsGroup that CreateGroup and AddPageGroup put
            // on the page.
            MenuActionsGroup group = gpoupViewInfo.PageGroup as MenuActionsGroup;

            if (group.AllowReduce.HasValue && !group.AllowReduce.Value)
            {
                return 1;
            }

            return base.Reduce();
        }
    }
    /// <summary>
    /// Runs the base item creation first, so the items exist before SmallWithText is added to each
    /// one's allowed styles.
    /// </summary>
    class CustomRibbonQuickAccessToolBarViewInfo : RibbonQuickAccessToolbarViewInfo
    {
        public CustomRibbonQuickAccessToolBarViewInfo(RibbonQuickAccessToolbar toolbar) : base(toolbar)
        { }

        protected override void CreateItemsViewInfo()
        {
            base.CreateItemsViewInfo();

            foreach (RibbonItemViewInfo item in Items)
            {
                item.AllowedStyles |= RibbonItemStyles.SmallWithText;
            }
        }
    }
    /// <summary>
    /// Returned from MenuActionsControl.CreateViewInfo, so both replacements apply to every ribbon
    /// of this type.
    /// </summary>
    class CustomRibbonViewInfo : RibbonViewInfo
    {
        public CustomRibbonViewInfo(RibbonControl ribbon) : base(ribbon)
        { }

        protected override RibbonQuickAccessToolbarViewInfo CreateToolbarInfo()
        {
            return new CustomRibbonQuickAccessToolBarViewInfo(Ribbon.Toolbar);
        }

        protected override RibbonPageGroupLayoutCalculator CreateGroupLayoutCalculator(RibbonPageGroupViewInfo pageInfo)
        {
            return new CustomRibbonPageGroupComplexLayoutCalculator(pageInfo);
        }
    }
    class MenuActionsControl : RibbonControl, IRibbon
    {
        /// <summary>
        /// Receives the errors caught by the Remove methods.
        /// </summary>
        protected static TraceSource tsRibbon = new TraceSource("Client.Controls");

        /// <summary>
        /// Most recently applied layout. ClearActions sets it to null, so after a refresh only the
        /// current ribbon contents feed GetMenuActionsCustomizationLayout.
        /// </summary>
        private MenuActionsCustomizationLayout layout;
        private IInteractiveContext interactiveContext;

        #region Public
        public void Init(IInteractiveContext interactiveContext)
        {
            AutoSizeItems = false;
            this.interactiveContext = interactiveContext;
        }

        /// <summary>
        /// Clears all pages and items and rebuilds them from the descriptions inside one
        /// BeginUpdate/EndUpdate pair. OnRefresh fires after the pages exist but before the first
        /// page is selected.
        /// </summary>
        public void RefreshActions(IEnumerable<MenuActionsPageInfo> pages)
        {
            this.SafeInvoke(c =>
            {
                BeginUpdate();

                try
                {
                    ClearActions();

                    foreach (MenuActionsPageInfo info in pages)
                    {
                        CreatePage(info);
                    }

                    OnRefresh?.Invoke(this);

                    // The early return still runs the finally block, so an empty list leaves the
                    // control hidden with the empty state stored as its default layout.
                    if (Pages.Count == 0)
                    {
                        return;
                    }

                    SelectedPage = Pages[0];
                }
                finally
                {
                    SetCurrentLayoutAsDefault();
                    Visible = Pages.Count > 0;
                    EndUpdate();
                }
            }, true);
        }

        /// <summary>
        /// Merges the stored layout with the current ribbon. Stored entries are copied into new
        /// objects, so the Init calls below never touch the stored list. For example, stored
        /// entries A (hidden) and X, and current pages A and B, give A with Visible false and
        /// HasItem true, X with HasItem false, and a new B that takes the page's own visibility.
        /// </summary>
        public MenuActionsCustomizationLayout GetMenuActionsCustomizationLayout()
        {
            MenuActionsCustomizationLayout result = new MenuActionsCustomizationLayout();

            if (layout != null)
            {
                result.AddRange(layout.Select(i => new MenuActionsCustomizationLayoutItem
                {
                    Key = i.Key,
                    Text = i.Text,
                    Visible = i.Visible
                }));
            }

            // A key held more than once in the saved layout is looked up through its first entry.
            Dictionary<string, MenuActionsCustomizationLayoutItem> dict = result.GroupBy(i => i.Key).ToDictionary(g => g.Key, g => g.First());

            foreach (RibbonPage page in Pages)
            {
                // One dictionary serves pages, groups and items, because all three use their Name
                // (the description URI) as the key.
                if (!dict.TryGetValue(page.Name, out MenuActionsCustomizationLayoutItem pageLayout))
                {
                    pageLayout = new MenuActionsCustomizationLayoutItem
                    {
                        Key = page.Name,
                        Visible = page.Visible,
                    };
                    result.Add(pageLayout);
                }

                // Init sets HasItem, so entries with no current ribbon element keep HasItem false.
                pageLayout.Init(page.Text);

                foreach (RibbonPageGroup group in page.Groups)
                {
                    if (!dict.TryGetValue(group.Name, out MenuActionsCustomizationLayoutItem groupLayout))
                    {
                        groupLayout = new MenuActionsCustomizationLayoutItem
                        {
                            Key = group.Name,
                            Visible = group.Visible,
                        };
                        result.Add(groupLayout);
                    }

                    groupLayout.Init(group.Text);

                    foreach (BarItemLink itemLink in group.ItemLinks)
                    {
                        if (!dict.TryGetValue(itemLink.Item.Name, out MenuActionsCustomizationLayoutItem link))
                        {
                            link = new MenuActionsCustomizationLayoutItem
                            {
                                Key = itemLink.Item.Name,
                                Visible = itemLink.Visible,
                            };
                            result.Add(link);
                        }

                        // The link caption is read rather than the item caption, because
                        // AddBarCheckItem puts its caption on the link.
                        link.Init(itemLink.Caption);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Replaces the stored layout with a copy of the given one. A null or empty layout changes
        /// no visibility. Otherwise every page, group and link is first made visible and then set
        /// from its entry, so elements without an entry stay visible.
        /// </summary>
        public void ApplyCustomizationLayout(MenuActionsCustomizationLayout layout)
        {
            interactiveContext.ExecuteAsInteractive((interactive) =>
            {
                this.layout = new MenuActionsCustomizationLayout();

                if (layout != null)
                {
                    this.layout.AddRange(layout);
                }

                if (this.layout.IsEmpty())
                {
                    return;
                }

                // When a key appears more than once, the first entry wins, the same as in
                // GetMenuActionsCustomizationLayout.
                Dictionary<string, MenuActionsCustomizationLayoutItem> dict = this.layout.GroupBy(i => i.Key).ToDictionary(g => g.Key, g => g.First());

                BeginUpdate();

                try
                {
                    foreach (RibbonPage page in Pages)
                    {
                        page.Visible = true;

                        if (dict.TryGetValue(page.Name, out MenuActionsCustomizationLayoutItem pageLayout))
                        {
                            page.Visible = pageLayout.Visible;
                        }

                        foreach (RibbonPageGroup group in page.Groups)
                        {
                            group.Visible = true;

                            if (dict.TryGetValue(group.Name, out MenuActionsCustomizationLayoutItem groupLayout))
                            {
                                group.Visible = groupLayout.Visible;
                            }

                            foreach (BarItemLink link in group.ItemLinks)
                            {
                                link.Visible = true;

                                if (dict.TryGetValue(link.Item.Name, out MenuActionsCustomizationLayoutItem linkLayout))
                                {
                                    link.Visible = linkLayout.Visible;
                                }
                            }

                            // A group stays visible only if at least one of its links does. For
                            // example, a group whose two links are both hidden in the layout is
                            // hidden even if its own entry says visible.
                            group.Visible = group.Visible && group.ItemLinks.Any(i => i.Visible);
                        }

                        // The same rule applies one level up: a page whose groups are all hidden
                        // is hidden too.
                        page.Visible = page.Visible && page.Groups.Any(i => i.Visible);
                    }
                }
                finally
                {
                    EndUpdate();
                }
            });
        }

        protected override void ApplyCustomizationSettings(RibbonCustomizationModel model)
        {
            // Заглушка - отключить сохранение этой настройки в файл.
        }
        #endregion

        #region Private metitods
        /// <summary>
        /// Items are cleared before the groups and pages, and each page's groups are cleared before
        /// the pages themselves are cleared.
        /// </summary>
        private void ClearActions()
        {
            layout?.Clear();
            layout = null;

            Items.Clear();

            foreach (RibbonPage page in Pages)
            {
                page.Groups.Clear();
            }

            Pages.Clear();
        }

        /// <summary>
        /// The page Name is the description URI, which becomes the layout key.
        /// </summary>
        private void CreatePage(MenuActionsPageInfo info)
        {
            RibbonPage page = new RibbonPage
            {
                Name = info.URI,
                Text = info.Text
            };

            foreach (MenuActionsGroupInfo group in info.Groups.Values)
            {
                CreateGroup(page, group);
            }

            Pages.Add(page);
        }

        private void CreateGroup(RibbonPage page, MenuActionsGroupInfo info)
        {
            MenuActionsGroup group = new MenuActionsGroup
            {
                ShowCaptionButton = false,
                Name = info.URI,
                Text = info.Text
            };

            // AllowMinimize is set only when the description gives it, so the group default
            // applies otherwise. AllowReduce is copied even when null, so the layout calculator
            // can tell whether it was set.
            if (info.AllowMinimize.HasValue)
            {
                group.AllowMinimize = info.AllowMinimize.Value;
            }

            group.AllowReduce = info.AllowReduce;

            foreach (IMenuActionsItemLink link in info.Links.Values)
            {
                CreateItemLink(group.ItemLinks, link);
            }

            page.Groups.Add(group);
        }

        /// <summary>
        /// Sub items call back into this method for their own links, so nested menus of any depth
        /// are built recursively. A link type not handled here throws.
        /// </summary>
        private void CreateItemLink(BarItemLinkCollection host, IMenuActionsItemLink info)
        {
            switch (info)
            {
                case MenuActionsSubInfo subInfo:
                    CreateSubItem(host, subInfo);
                    break;
                case MenuActionsButtonInfo buttonInfo:
                    CreateButtonItem(host, buttonInfo);
                    break;
                case MenuActionsCheckedButtonInfo checkedButtonInfo:
                    CreateCheckedButtonItem(host, checkedButtonInfo);
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(info));
            }
        }

        private void CreateSubItem(BarItemLinkCollection host, MenuActionsSubInfo info)
        {
            BarSubItem item = CreateBarItem<BarSubItem>(host, info);

            foreach (IMenuActionsItemLink link in info.Links.Values)
            {
                CreateItemLink(item.ItemLinks, link);
            }
        }

        private void CreateButtonItem(BarItemLinkCollection host, MenuActionsButtonInfo info)
        {
            BarButtonItem item = CreateBarItem<BarButtonItem>(host, info);

            // Each click runs the description's action with its URI inside an interactive scope
            // from the context stored by Init.
            item.ItemClick += async (s, e) => await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                await info.Action(i, info.URI);
            });
        }

        private void CreateCheckedButtonItem(BarItemLinkCollection host, MenuActionsCheckedButtonInfo info)
        {
            BarCheckItem item = CreateBarItem<BarCheckItem>(host, info);

            item.Checked = info.Checked;

            item.GroupIndex = info.GroupIndex;

            // Copies the item's current check state into the description before the action
            // receives it, so the description and the item agree.
            item.ItemClick += async (s, e) => await interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                info.Checked = item.Checked;
                await info.Action(i, info.URI, item.Checked);
            });

            // Carries check changes raised by the description over to the item. The equality test
            // returns early when the item already matches, so an unchanged value writes nothing.
            info.OnCheckedChanged += (c) =>
                {
                    if (item.Checked == c)
                        return;

                    item.Checked = c;
                    info.Checked = c;
                };
        }

        /// <summary>
        /// Each item is added to the host link collection, which places it on screen, and to the
        /// ribbon's Items, which ClearActions and RemoveItem work on. The URI becomes the Name, and
        /// so the layout key.
        /// </summary>
        private TBarItem CreateBarItem<TBarItem>(BarItemLinkCollection host, MenuActionsBaseItemInfo info)
            where TBarItem : BarItem, new()
        {
            TBarItem item = new TBarItem
            {
                Name = info.URI,
                Caption = info.Text,
                Glyph = info.Image,
                LargeGlyph = info.LargeImage
            };

            host.Add(item);

            Items.Add(item);

            return item;
        }

        protected override RibbonViewInfo CreateViewInfo()
        {
            return new CustomRibbonViewInfo(this);
        }
        #endregion

        #region IRibbon
        public event Action<IRibbon> OnRefresh;

        /// <summary>
        /// The caption doubles as the Name, so the page's layout key is its text.
        /// </summary>
        public IComponent AddPage(string text)
        {
            return this.GetWithSafeInvoke(c =>
            {
                RibbonPage item = new RibbonPage
                {
                    Text = text,
                    Name = text
                };
                Pages.Add(item);
                return item;
            }, true);
        }

        public void RemovePage(IComponent page)
        {
            this.SafeInvoke(c =>
            {
                if (!(page is RibbonPage item))
                {
                    return;
                }

                try
                {
                    if (!Pages.Contains(item))
                    {
                        return;
                    }

                    Pages.Remove(item);

                    item.Dispose();
                }
                catch (Exception ex)
                {
                    tsRibbon.Error1(ex, "Failed to RemovePage");
                }
            }, true);
        }

        /// <summary>
        /// A page argument that is not a RibbonPage throws ArgumentNullException; a page not on
        /// this ribbon throws ArgumentOutOfRangeException.
        /// </summary>
        public IComponent AddPageGroup(IComponent page, string text, bool? showCaptionButton = null, bool? allowMinimize = null)
        {
            return this.GetWithSafeInvoke<MenuActionsControl, IComponent>(c =>
            {
                if (!(page is RibbonPage item))
                {
                    throw new ArgumentNullException(nameof(page));
                }

                if (!Pages.Contains(item))
                {
                    throw new ArgumentOutOfRangeException(nameof(page));
                }

                MenuActionsGroup group = new MenuActionsGroup
                {
                    Text = text,
                    Name = item.Name + "\\" + text
                };
                if (showCaptionButton.HasValue)
                {
                    group.ShowCaptionButton = showCaptionButton.Value;
                }
                if (allowMinimize.HasValue)
                {
                    group.AllowMinimize = allowMinimize.Value;
                }
                item.Groups.Add(group);
                return group;
            }, true);
        }

        /// <summary>
        /// Arguments that are not groups, groups with no page, and groups whose page is not on this
        /// ribbon are ignored. Failures are logged rather than thrown.
        /// </summary>
        public void RemovePageGroup(IComponent group)
        {
            this.SafeInvoke(c =>
            {
                if (!(group is RibbonPageGroup item))
                {
                    return;
                }

                RibbonPage page = item.Page;

                if (page == null)
                {
                    return;
                }

                try
                {
                    if (!this.Pages.Contains(page))
                    {
                        return;
                    }

                    page.Groups.Remove(item);

                    group.Dispose();
                }
                catch (Exception ex)
                {
                    tsRibbon.Error1(ex, "Failed to RemovePageGroup");
                }
            }, true);
        }

        /// <summary>
        /// The item is only registered in Items and gets no link, so it does not appear until the
        /// caller links it somewhere.
        /// </summary>
        public IComponent AddBarButtonItem()
        {
            return this.GetWithSafeInvoke(c =>
            {
                BarButtonItem item = new BarButtonItem();
                Items.Add(item);
                return item;
            }, true);
        }

        public IComponent AddBarEditItem()
        {
            return this.GetWithSafeInvoke(c =>
            {
                BarEditItem item = new BarEditItem();
                Items.Add(item);
                return item;
            }, true);
        }

        /// <summary>
        /// The item name extends the group name in the same way, so group "Tools\Edit" and caption
        /// "Bold" give "Tools\Edit\Bold". The caption is set on the link that is returned from
        /// ItemLinks.Add.
        /// </summary>
        public IComponent AddBarCheckItem(IComponent group, string caption, Action<bool> action, Image glyph = null, Image largeGlyph = null)
        {
            return this.GetWithSafeInvoke<MenuActionsControl, IComponent>(c =>
            {
                if (!(group is RibbonPageGroup item))
                {
                    throw new ArgumentNullException(nameof(group));
                }

                RibbonPage page = item.Page;

                if (!this.Pages.Contains(page))
                {
                    throw new ArgumentOutOfRangeException(nameof(page));
                }

                BarCheckItem barItem = new BarCheckItem
                {
                    Name = item.Name + "\\" + caption,
                    Glyph = glyph,
                    LargeGlyph = largeGlyph
                };

                Items.Add(barItem);

                item.ItemLinks.Add(barItem).Caption = caption;

                // The callback receives the item's Checked value at the moment of the click.
                barItem.ItemClick += (s, e) => action((e.Item as BarCheckItem).Checked);

                return barItem;
            }, true);
        }

        /// <summary>
        /// Only check items registered in this ribbon's Items are changed. Anything else is
        /// ignored.
        /// </summary>
        public void SetBarCheckItemValue(IComponent item, bool value)
        {
            this.SafeInvoke(c =>
            {
                if (!(item is BarCheckItem barItem))
                {
                    return;
                }

                if (!Items.Contains(barItem))
                {
                    return;
                }

                barItem.Checked = value;
            }, true);
        }

        public void RemoveItem(IComponent item)
        {
            this.SafeInvoke(c =>
            {
                if (!(item is BarItem barItem))
                {
                    return;
                }

                if (!Items.Contains(barItem))
                {
                    return;
                }

                try
                {
                    // Links are taken from index 0 until none remain. The collection shrinks with
                    // each Remove, so this avoids enumerating it while removing from it.
                    while (barItem.Links.Count > 0)
                    {
                        BarItemLink link = barItem.Links[0];
                        barItem.Links.Remove(link);
                        link.Dispose();
                    }

                    Items.Remove(barItem);

                    item.Dispose();
                }
                catch (Exception ex)
                {
                    tsRibbon.Error1(ex, "Failed to RemovePageGroup");
                }
            }, true);
        }

        /// <summary>
        /// The ribbon is itself the WinForms control, so it returns itself.
        /// </summary>
        public Control GetInnerControl()
        {
            return this;
        }
        #endregion
    }

    public class MenuActionsCustomizationLayout : List<MenuActionsCustomizationLayoutItem>
    {

    }

    /// <summary>
    /// One entry per page, group or item, matched by Key. Only Key, Visible and Text are serialized
    /// to XML; ParentKey and HasItem are marked XmlIgnore.
    /// </summary>
    public class MenuActionsCustomizationLayoutItem
    {
        public string Key { get; set; }

        public bool Visible { get; set; }

        public string Text { get; set; }

        private string parentKey;

        /// <summary>
        /// Computed on first read and then cached, so a later change to Key does not update it.
        /// Everything before the last backslash is returned, so "Tools\Edit\Bold" gives
        /// "Tools\Edit". A key with no backslash, or one only at position 0, gives the literal
        /// "Empty".
        /// </summary>
        [XmlIgnore]
        public string ParentKey
        {
            get
            {
                if (parentKey.IsEmpty())
                {
                    int pos = Key.LastIndexOf('\\');
                    parentKey = pos > 0 ? Key.Substring(0, pos) : "Empty";
                }
                return parentKey;
            }
        }

        [XmlIgnore]
        public bool HasItem { get; private set; }

        /// <summary>
        /// HasItem is true only when a current ribbon element supplies non-empty text. Text is
        /// replaced only in that case, so a stored text survives an empty caption.
        /// </summary>
        internal void Init(string itemText)
        {
            HasItem = !itemText.IsEmpty();
            if (HasItem)
            {
                Text = itemText;
            }
        }
    }
    #endregion

    #region RibbonPage

    class MenuActionsGroup : RibbonPageGroup
    {
        /// <summary>
        /// Null leaves reduction to the base layout calculator. Only false blocks it.
        /// </summary>
        public bool? AllowReduce { get; set; }
    }
    #endregion

}
