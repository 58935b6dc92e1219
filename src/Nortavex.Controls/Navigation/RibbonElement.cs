/*
 * Base for the objects that turn menu items into DevExpress ribbon content. Subclasses override
 * Add or Insert and use the protected helpers. These find or create pages and groups by name,
 * resolve images and translations through the current portal, and create bar items that go into
 * the ribbon and the shared menu-item collection under a root key. Because pages and groups are
 * reused by name, repeated calls collect into the same group. The item helpers return null when
 * the collection already holds the item, telling callers not to add another link.
 */
using System.Diagnostics;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Controls.Navigation
{
    internal abstract class RibbonElement
    {
        protected readonly RibbonControl m_RibbonControl;
        protected readonly RibbonMenuItemCollection m_MenuItemCollection;

        /// <summary>
        /// Shared by every element instance.
        /// </summary>
        protected static TraceSource ts = new TraceSource("Client.Controls");

        public RibbonElement(RibbonControl owner, RibbonMenuItemCollection menuItemCollection)
        {
            m_RibbonControl = owner;
            m_MenuItemCollection = menuItemCollection;
        }

        /// <summary>
        /// Does nothing by default; only subclasses that override it add content.
        /// </summary>
        public virtual void Add(string rootKey, MenuItem mi)
        {
        }

        public virtual void Insert(string rootKey, int index, MenuItem mi)
        {
        }

        protected RibbonPage GetPage(string name)
        {
            return GetPage(name, name);
        }
        /// <summary>
        /// An existing page is returned as is, so the text takes effect only when the page is first
        /// created.
        /// </summary>
        protected RibbonPage GetPage(string name, string text)
        {
            RibbonPage ribbonPage = m_RibbonControl.Pages.GetPageByName(name);
            if (ribbonPage == null)
            {
                ribbonPage = new RibbonPage();
                ribbonPage.Name = name;
                ribbonPage.Text = text;
                m_RibbonControl.Pages.Add(ribbonPage);
            }
            return ribbonPage;
        }

        /// <summary>
        /// Without hints, or with empty hint fields, the group lands on the page named main with
        /// the text Home.
        /// </summary>
        protected RibbonPageGroup GetPageGroup(MenuItem mi)
        {
            MenuItemRibbonHints hints = MenuItemRibbonHints.GetRibbonHints(mi);
            string pageName = "main";
            string pageText = "Home";
            if (hints != null)
            {
                if (string.IsNullOrEmpty(hints.PageName) == false)
                    pageName = hints.PageName;
                if (string.IsNullOrEmpty(hints.PageText) == false)
                    pageText = hints.PageText;
            }
            return GetPageGroup(GetPage(pageName, pageText), mi, hints);
        }
        /// <summary>
        /// The group name defaults to the item key and the text to its current caption. A hint's
        /// group text is treated as a translation key, so a hint with PageGroupText relations shows
        /// the translated caption.
        /// </summary>
        protected RibbonPageGroup GetPageGroup(RibbonPage page, MenuItem mi, MenuItemRibbonHints hint)
        {
            string groupName = mi.Key;
            string groupText = mi.CurrentCaption;
            if (hint != null)
            {
                if (string.IsNullOrEmpty(hint.PageGroupName) == false)
                    groupName = hint.PageGroupName;
                if (string.IsNullOrEmpty(hint.PageGroupText) == false)
                    groupText = GetTranslation(hint.PageGroupText);
            }
            return GetPageGroup(page, groupName, groupText, hint);
        }
        protected RibbonPageGroup GetPageGroup(RibbonPage page, string key, string text, MenuItemRibbonHints hint)
        {
            // A group found by name keeps its original text, tag and minimize setting; hint
            // settings apply only when it is created.
            RibbonPageGroup pageGroup = page.GetGroupByName(key);
            if (pageGroup == null)
            {
                pageGroup = new RibbonPageGroup();
                pageGroup.ShowCaptionButton = false;
                pageGroup.Name = key;
                pageGroup.Text = text;
                if (hint != null)
                {
                    pageGroup.Tag = hint;
                    // Only a hint that forbids minimizing changes the group's own setting.
                    if (!hint.AllowMinimize)
                        pageGroup.AllowMinimize = false;
                }
                page.Groups.Add(pageGroup);
            }
            return pageGroup;
        }

        protected System.Drawing.Bitmap ResolvePicture(string name, System.Drawing.Size size)
        {
            return Portal.CurrentInstance.Images.GetImage(name, size, ImageCache.MatchingRule.BestMatch);
        }

        protected string GetTranslation(string key)
        {
            return Portal.CurrentInstance.Translation.GetFieldCurrentCaption(key, null);
        }

        protected BarButtonItem CreateButtonItem(string rootKey, MenuItem mi, bool showGlyph)
        {
            return CreateButtonItem(rootKey, mi, null, showGlyph);
        }
        protected BarButtonItem CreateButtonItem(string rootKey, MenuItem mi, DropDownButtonMenuItem miDropDown, bool showGlyph)
        {
            // A non-null entry from ReplaceMenuItem stops creation: no new button is made, and
            // null tells the caller to add no link.
            if (m_MenuItemCollection.ReplaceMenuItem(rootKey, mi, miDropDown) != null)
                return null;

            ts.Verbose0("Creating a button for {0}/{1}", rootKey, mi.Key);
            BarButtonItem barItem = new BarButtonItem();
            barItem.Caption = mi.CurrentCaption;
            barItem.Name = mi.Key;
            // Glyphs are loaded at 16 and 32 pixels only when requested and a picture id is set.
            if (showGlyph && !string.IsNullOrEmpty(mi.PictureID))
            {
                barItem.Glyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(16, 16));
                barItem.LargeGlyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(32, 32));
            }
            m_RibbonControl.Items.Add(barItem);
            // The drop-down menu item is stored on the new collection entry; it is null for the
            // three-argument overload.
            m_MenuItemCollection.Add(rootKey, mi, barItem).DropDownMenuItem = miDropDown;
            return barItem;
        }
        protected BarSubItem CreateSubItem(string rootKey, MenuItem mi, bool showGlyph)
        {
            return CreateSubItem(rootKey, mi, showGlyph, true);
        }
        /// <summary>
        /// Reuses the bar sub item of an existing entry, or creates and registers a new one, then
        /// adds a button for each child. With skipEmptyCaptions true, children without a caption
        /// key are left out. The sub item is returned only when newly created, so callers link it
        /// just once, while an existing one still receives buttons for children not yet registered.
        /// </summary>
        protected BarSubItem CreateSubItem(string rootKey, MenuItem mi, bool showGlyph, bool skipEmptyCaptions)
        {
            BarSubItem subItem = null;
            RibbonMenuItem rmi = m_MenuItemCollection.ReplaceMenuItem(rootKey, mi);
            if (rmi != null)
            {
                subItem = rmi.BarItem as BarSubItem;
            }
            else
            {
                ts.Verbose0("Creating a submenu for {0}/{1}", rootKey, mi.Key);
                subItem = new BarSubItem();
                subItem.Caption = mi.CurrentCaption;
                subItem.Name = mi.Key;
                if (showGlyph && !string.IsNullOrEmpty(mi.PictureID))
                {
                    subItem.Glyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(16, 16));
                    subItem.LargeGlyph = ResolvePicture(mi.PictureID, new System.Drawing.Size(32, 32));
                }
                m_RibbonControl.Items.Add(subItem);
                m_MenuItemCollection.Add(rootKey, mi, subItem);
            }
            MenuItem[] children = mi.GetChildren();
            foreach (MenuItem child in children)
            {
                if (!(skipEmptyCaptions && string.IsNullOrEmpty(child.CaptionKey)))
                {
                    BarButtonItem buttonItem = CreateButtonItem(rootKey, child, showGlyph);
                    if (buttonItem != null)
                    {
                        subItem.AddItem(buttonItem);
                    }
                }
            }

            return rmi == null ? subItem : null;
        }
    }
}
