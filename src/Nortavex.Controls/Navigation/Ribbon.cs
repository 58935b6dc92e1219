/*
 * Hosts a DevExpress ribbon as a toolbar of the browser framework. Menu items passed to Add and
 * AddAtPosition become ribbon pages, groups or quick access toolbar links, tracked by a
 * RibbonMenuItemCollection, and a ribbon click is traced back to its MenuItem and run through the
 * business item. An optional context-dependent menu provider pushes its menus in; on its
 * MenuChanged event its items are added again and its supported keys that it no longer returns are
 * removed. Work is routed through ExecuteInMainThread, update suspension is paired with BarManager
 * BeginUpdate/EndUpdate, and the minimized state and quick access layout are saved per business
 * object.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using Control = System.Windows.Forms.Control;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon.ViewInfo;
using OblaTec.BW2Browser.Forms;
using System.Drawing.Imaging;
using System.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Controls.Navigation
{
  public class Ribbon : ToolBar, IRibbon
  {
    #region Ribbon Control Root

    /// <summary>
    /// The DevExpress ribbon itself. It is created in the constructor, handed out by WinControl and
    /// GetInnerControl, and added to the container on the first OnAppear.
    /// </summary>
    private CustomRibbonControl m_RibbonControl;
    /// <summary>
    /// Maps ribbon bar items to framework menu items. Add raises its version before placing an item
    /// and calls ClearByVersion for that key afterwards.
    /// </summary>
    private RibbonMenuItemCollection m_MenuItems;
    /// <summary>
    /// The provider set by SetMenuProvider, or null. CleanUpEmptyPageGroups also reads it to decide
    /// whether the first page may be removed.
    /// </summary>
    private IMenuProvider m_ContextDependentMenuProvider;

    public Control WinControl
    {
      get
      {
        return m_RibbonControl;
      }
    }

    public Ribbon(ControlContainer container)
      : base(container)
    {
      m_RibbonControl = new CustomRibbonControl();

      // AppearanceObject.DefaultFont is static, so the skin font becomes the default for
      // DevExpress appearances in general, not only for this ribbon.
      if (Skin.FormSkin.IsUseFontFromSkin)
      {
        DevExpress.Utils.AppearanceObject.DefaultFont = Skin.ControlSkin.Font;
      }

      // BeginInit and EndInit bracket the property setup so the ribbon applies it as one batch.
      this.m_RibbonControl.BeginInit();

      // Set the custom quick access toolbar 
      m_RibbonControl.Toolbar.ShowCustomizeItem = false;

      // Keeps the quick access separator in place and syncs its stored settings whenever links are
      // added or removed.
      this.m_RibbonControl.Toolbar.LinksChanged += new LinksChangedEventHandler(m_RibbonControl_QuickAccessToolbar_LinksChanged);
      this.m_RibbonControl.ShowCustomizationMenu += new RibbonCustomizationMenuEventHandler(m_RibbonControl_ShowCustomizationMenu);
      
      // Show expand collapse button. Note that id of this button must be 0 and the button must be added before MaxItemId is set.
      this.m_RibbonControl.ExpandCollapseItem.Id = 0;
      this.m_RibbonControl.Items.Add(this.m_RibbonControl.ExpandCollapseItem);

      this.m_RibbonControl.Location = new Point(0, 0);
      this.m_RibbonControl.MaxItemId = 5;
      this.m_RibbonControl.Name = "formHostRibbon";
      // Clicks go to m_RibbonControl_ItemClick, and height changes are copied to this toolbar box
      // by m_RibbonControl_SizeChanged.
      this.m_RibbonControl.ItemClick += new ItemClickEventHandler(m_RibbonControl_ItemClick);
      this.m_RibbonControl.SizeChanged += new EventHandler(m_RibbonControl_SizeChanged);
      this.m_RibbonControl.RibbonStyle = RibbonControlStyle.Office2013;
      this.m_RibbonControl.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False;
      this.m_RibbonControl.EndInit();

      // The collection is built only after EndInit, so it receives a fully initialized ribbon.
      m_MenuItems = new RibbonMenuItemCollection(m_RibbonControl);
    }
    #endregion

    /// <summary>
    /// Suppresses the customization menu when the right-clicked element has no item link or item,
    /// or when the item name starts with "MainTab" (case-insensitive). Because &amp;&amp; binds
    /// tighter than ||, the name test only matters once Link and Item are non-null. Other items
    /// keep the menu.
    /// </summary>
    private void m_RibbonControl_ShowCustomizationMenu(object sender, RibbonCustomizationMenuEventArgs e)
    {
      // Disable customization context menu
      if (e.CustomizationMenu.ItemLinks != null)
      {
        if (e.Link == null || e.Link.Item == null || e.Link.Item.Name != null && e.Link.Item.Name.StartsWith("MainTab", StringComparison.OrdinalIgnoreCase))
        {
          e.ShowCustomizationMenu = false;
        }
      }
    }

    /// <summary>
    /// Refresh actions are ignored, and so are changes during disposal, when the toolbar is being
    /// torn down.
    /// </summary>
    private void m_RibbonControl_QuickAccessToolbar_LinksChanged(CollectionChangeEventArgs e)
    {
      if (e.Action == CollectionChangeAction.Add || e.Action == CollectionChangeAction.Remove)
      {
        if (!m_RibbonControl.Disposing && !m_RibbonControl.IsDisposed)
        {
          // Puts a group separator before the first link whose item name does not start with
          // "MainTab". This splits the main-tab links from the rest. Links with a null name are
          // skipped.
          foreach (DevExpress.XtraBars.BarItemLink link in m_RibbonControl.Toolbar.ItemLinks)
          {
            if(link.Item.Name != null && !link.Item.Name.StartsWith("MainTab", StringComparison.OrdinalIgnoreCase))
            {
              link.BeginGroup = true;
              // Only the first matching link gets the separator.
              break;
            }
          }
          m_MenuItems.SynchronizeQuickAccessToolbarSettings();
        }
      }
    }

    /// <summary>
    /// All Operations with BarManger and RibbonControl MUST be executed in UI Thread.
    /// Otherwise the process hangs after undocking DocumentViewer form.
    /// </summary>
    private void ExecuteInMainThread(Action action)
    {
      // On the UI thread the action runs inline. Nested calls from lambdas that already run here
      // therefore run directly. GetMenuProvider, get_Exists and the other value-returning callers
      // read a variable set inside the action right after this method returns.
      if (!m_RibbonControl.InvokeRequired)
      {
        action();
        return;
      }
      string message = string.Join(Environment.NewLine, new string[]{
        "Warning for the Method: \"ExecuteInMainThread\"",
        "StackTrace: " + Environment.StackTrace
      });

      // The stack trace is logged so callers that reach the ribbon from another thread can be
      // found.
      tsRibbon.Warning(message);
      ControlExtensions.SafeInvoke(m_RibbonControl,
        c =>
        {
          action();
        },
        true);
    }

    public override IMenuProvider GetMenuProvider()
    {
      IMenuProvider result = null;
      ExecuteInMainThread(
        () =>
        {
          result = m_ContextDependentMenuProvider;
        });
      return result;
    }

    // Warning: only legacy explorer method is used. Since legacy explorer has no ribbon the method is never called
    [Obsolete("Base class method is refenced only in the legacy explorer. The method is never called since legacy explorer has no ribbon")]
    public override void SetMenuProvider(IMenuProvider menuProvider)
    {
      // If the provider changed, it detaches the old provider's handler, removes every key the old
      // provider supports, attaches the new one and sets the quick access prefix to the owner GUID
      // (null when the new provider is null). Menus are then re-added and OnRefresh raised in
      // every case. This all sits between SuspendUpdate and ResumeUpdate, so the bar manager
      // applies it as one update.
      ExecuteInMainThread(
        () =>
        {
          this.SuspendUpdate();

          try
          {
            if (menuProvider != m_ContextDependentMenuProvider)
            {
              if (m_ContextDependentMenuProvider != null)
              {
                m_ContextDependentMenuProvider.MenuChanged -= m_ContextDependentMenuProvider_MenuChanged;

                try
                {
                  foreach (string key in m_ContextDependentMenuProvider.GetSupportedMenuKeys())
                  {
                    this.Remove(key);
                  }
                }
                catch (Exception ex)
                {
                  // A failure while removing old keys is logged and the switch to the new provider
                  // still goes ahead.
                  tsRibbon.Error(ex, "Failed to clear root menu keys of the previous provider. Clearing all keys...");
                }
              }
              m_ContextDependentMenuProvider = menuProvider;
              if (m_ContextDependentMenuProvider != null)
              {
                m_ContextDependentMenuProvider.MenuChanged += m_ContextDependentMenuProvider_MenuChanged;
              }

              m_MenuItems.SetMenuProviderQuickAccessToolbarPrefix(menuProvider?.GetOwnerBusinessObjectGuid());
            }

            OnMenuProviderMenuChanged();

            // The event is copied to a local first, so a handler removed between the null check
            // and the call cannot cause a null invocation.
            var refresh = OnRefresh;
            if (refresh != null)
              refresh(this);
          }
          finally
          {
            this.ResumeUpdate();
          }
        });
    }

    void m_ContextDependentMenuProvider_MenuChanged(object sender, EventArgs args)
    {
      ExecuteInMainThread(
        () =>
        {
          // Suspending here lets the re-add and removal in OnMenuProviderMenuChanged reach the bar
          // manager as one update.
          this.SuspendUpdate();

          try
          {
            OnMenuProviderMenuChanged();
          }
          finally
          {
            this.ResumeUpdate();
          }
        });
    }

    /// <summary>
    /// Adds each non-null menu, then removes supported keys the provider did not return. Example:
    /// the provider supports A, B and C and returns A and C, so B is removed. If GetMenus returns
    /// null, nothing is added or removed.
    /// </summary>
    private void OnMenuProviderMenuChanged()
    {
      ExecuteInMainThread(
        () =>
        {
          if (m_ContextDependentMenuProvider != null)
          {
            IEnumerable<MenuItem> menus = m_ContextDependentMenuProvider.GetMenus();
            if (menus != null)
            {
              List<string> addedKeys = new List<string>();
              foreach (MenuItem mi in menus)
              {
                if (mi != null)
                {
                  this.Add(mi);
                  addedKeys.Add(mi.Key);
                }
              }

              foreach (string key in m_ContextDependentMenuProvider.GetSupportedMenuKeys().Except(addedKeys))
              {
                this.Remove(key);
              }
            }
          }
        });
    }

    private void m_RibbonControl_SizeChanged(object sender, EventArgs e)
    {
      // Only the height follows the ribbon; the width stays. The host then rearranges so the other
      // boxes move to fit the new ribbon height.
      base.Size = new Size(base.Size.Width, m_RibbonControl.Height);
      if (this.Container.BusinessItem?.Host != null)
      {
        this.Container.BusinessItem.Host.ArrangeHost();
      }
    }

    private void m_RibbonControl_ItemClick(object sender, ItemClickEventArgs e)
    {
      // Only items known to the collection and backed by a BarButtonItem act on a click.
      RibbonMenuItem rmi = m_MenuItems.Find(e.Item);
      if (rmi != null && (rmi.BarItem is BarButtonItem))
      {
        OblaTec.BW2Browser.Tools.MenuItem mi = rmi.MenuItem;
        if (mi != null)
        {
          // For an entry of a drop-down, the chosen entry is stored as the drop-down's
          // SelectedItem and ButtonItem, and the drop-down itself is clicked. Its Click can then
          // see which entry was picked.
          if (rmi.DropDownMenuItem != null)
          {
            rmi.DropDownMenuItem.SelectedItem = mi;
            rmi.DropDownMenuItem.ButtonItem = mi;
            mi = rmi.DropDownMenuItem;
          }

          // BeginInvoke posts the click to the message queue, so the action runs after the
          // ribbon's own ItemClick handling returns.
          m_RibbonControl.BeginInvoke(
            new MethodInvoker(
              () =>
              {
                this.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(
                  i =>
                  {
                    try
                    {
                      mi.Click();
                    }
                    catch (Exception ex)
                    {
                      // The failure is logged here, and the exception is still passed on to the
                      // caller of Click.
                      tsRibbon.Error(ex, "Failed to execute menu action");
                      throw ex;
                    }
                  }, this);
              }
            )
          );
        }
      }
    }

    protected override void OnResize(ref Point rPosition, ref Size rSize)
    {
      // Keeps this box's height equal to the ribbon's, whatever size is requested; the position
      // and width are left as passed in.
      rSize.Height = m_RibbonControl.Height;
    }

    protected override void OnAppear(bool FirstTime)
    {
      ExecuteInMainThread(
        () =>
        {
          base.OnAppear(FirstTime);
          if (FirstTime)
          {
            // User settings are loaded before the ribbon is added to the container, so the
            // restored minimized state and quick access links apply from the start.
            this.LoadUserSettings();
            this.Container.AddBox(m_RibbonControl);
            // The skin name is set on UserLookAndFeel.Default, which is shared, so it changes the
            // default look of other DevExpress controls as well.
            DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName = "Office 2013";
            if (Skin.FormSkin.RibbonElementBackColor != Color.Empty)
            {
              DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel)[DevExpress.Skins.RibbonSkins.SkinButton].Color.BackColor = Color.White;
            }
          }
        });
    }

    public override void SuspendUpdate()
    {
      ExecuteInMainThread(
        () =>
        {
          // IsUpdateSuspended is tested before base.SuspendUpdate changes it, so only the
          // outermost suspend calls BeginUpdate. Two nested suspends give one BeginUpdate.
          if (!IsUpdateSuspended)
          {
            m_RibbonControl.Manager.BeginUpdate();
          }
          base.SuspendUpdate();
        });
    }

    public override void ResumeUpdate()
    {
      ExecuteInMainThread(
        () =>
        {
          // EndUpdate is called only when this resume switched IsUpdateSuspended from true to
          // false. With two nested suspends, the first resume calls nothing and the second calls
          // EndUpdate.
          bool wasSuspended = IsUpdateSuspended;

          base.ResumeUpdate();

          if (wasSuspended && !IsUpdateSuspended)
          {
            m_RibbonControl.Manager.EndUpdate();
          }
        });
    }

    public override void Rearrange()
    {
      ExecuteInMainThread(
        () =>
        {
          // The base arranges first. Items are then ordered by version, and groups and pages left
          // without links are dropped afterwards.
          base.Rearrange();
          m_MenuItems.ArrangeRibbonItemsByVersion();
          CleanUpEmptyPageGroups();
        });
    }

    protected override void OnSaveUserSettings()
    {
      ExecuteInMainThread(
        () =>
        {
          base.OnSaveUserSettings();

          try
          {
            if (this.Container != null && this.Container.BusinessItem != null)
            {
              // Settings are stored per business object under "<GUID>_RibbonSettings". The value
              // is a flag and a semicolon followed by the quick access string, e.g. "1;" plus that
              // string when the ribbon is minimized. Errors are swallowed, so a failed save leaves
              // the old value.
              string key = this.Container.BusinessItem.BusinessObject.GUID + "_RibbonSettings";
              string value = m_RibbonControl.Minimized ? "1;" : "0;";
              value += m_MenuItems.SaveQuickAccessToolbarSettings();    	
              this.UserSettings.SetValue(key, value);
            }
          }
          catch { }
        });
    }

    private void LoadUserSettings()
    {
      ExecuteInMainThread(
        () =>
        {
          try
          {
            if (this.Container != null && this.Container.BusinessItem != null)
            {
              string key = this.Container.BusinessItem.BusinessObject.GUID + "_RibbonSettings";
              if (this.UserSettings.KeyExists(key))
              {
                string value = this.UserSettings.GetString(key);
                // The stored value must be longer than one character. Substring(2) skips the flag
                // and its semicolon, so "0;" loads an empty quick access string. A '1' sets
                // Minimized; any other flag leaves the current state unchanged.
                if (value.Length > 1)
                {
                  if (value[0] == '1') m_RibbonControl.Minimized = true;
                  m_MenuItems.LoadQuickAccessToolbarSettings(value.Substring(2));
                }
              }
            }
          }
          catch { }
        });
    }

    public override bool SupportsContextDependentItems()
    {
      return true;
    }

    public override bool get_Exists(string Key)
    {
      bool keyFound = false;
      ExecuteInMainThread(
        () =>
        {
          // A key counts only if the base menu item knows it and a ribbon item has exactly that
          // Name. string.Compare with two strings is case-sensitive and culture-sensitive.
          if (m_MyMenuItem != null && m_MyMenuItem.get_KeyExists(Key))
          {
            foreach (BarItem bi in m_RibbonControl.Items)
            {
              if (string.Compare(Key, bi.Name) == 0)
              {
                keyFound = true;
                break;
              }
            }
          }
        });
      return keyFound;
    }

    public override int GetPosition(OblaTec.BW2Browser.Tools.MenuItem item, int cell = 0)
    {
      int position = -1;
      ExecuteInMainThread(
        () =>
        {
          // Returns the index of the first quick access link whose item name matches the key, or
          // -1 if there is none.
          for (int n = 0; n < m_RibbonControl.Toolbar.ItemLinks.Count; n++)
          {
            if (string.Compare(item.Key, m_RibbonControl.Toolbar.ItemLinks[n].Item.Name) == 0)
            {
              position = n;
              break;
            }
          }
        });
      return position;
    }

    public override void Add(string Key, string CaptionKey, string PictureID, string ToolTipTextKey, bool ShowCaption = false, int Cell = 0)
    {
      ExecuteInMainThread(
        () =>
        {
          // The base creates the menu item from the keys, and it is then placed in the quick
          // access toolbar, not on a page.
          OblaTec.BW2Browser.Tools.MenuItem mi = base.AddMenuItem(Key, CaptionKey, PictureID, ToolTipTextKey);
	        QuickAccessToolbarElement qatmi = new QuickAccessToolbarElement(m_RibbonControl, m_MenuItems);
	        qatmi.Add(mi.Key, mi);
        });
    }

    private void CleanUpEmptyPageGroups()
    {
      ExecuteInMainThread(
        () =>
        {
          // Walks pages from last to first so RemoveAt does not shift pages not yet visited.
          // Inside a page, j only moves on when no group was removed at j.
          for (int i = m_RibbonControl.Pages.Count - 1; i >= 0; i--)
          {
            if (m_RibbonControl.Pages[i].Groups.Count > 0)
            {
              int j = 0;
              while (j < m_RibbonControl.Pages[i].Groups.Count)
              {
                if (m_RibbonControl.Pages[i].Groups[j].ItemLinks.Count == 0)
                  m_RibbonControl.Pages[i].Groups.RemoveAt(j);
                else
                  j++;
              }
            }
            if (m_RibbonControl.Pages[i].Groups.Count == 0)
            {
              // Do not remove MainTab group because the next call of Pages.Insert will fail
              if (i > 0 || m_ContextDependentMenuProvider == null)
              {
                m_RibbonControl.Pages.RemoveAt(i);
              }
            }
          }
        });
    }

    public override void Add(OblaTec.BW2Browser.Tools.MenuItem Item, bool ShowCaption = false, int Cell = 0)
    {
      ExecuteInMainThread(
        () =>
        {
          if (Item == null)
            return;
          RibbonElement re = null;
          // The version is raised before the element is placed, and ClearByVersion runs for the
          // same key afterwards.
          m_MenuItems.IncreaseVersion();
          switch (Item.Key)
          {
            case "ObjectActions":
              if (Item.Enabled)
              {
                re = new ObjectActionsElement(m_RibbonControl, m_MenuItems);
                re.Add(Item.Key, Item);
              }
              break;

            case "ActionsMenuButton":
              // Item is replaced by the business item's "Actions" menu whether or not the button
              // was enabled. ClearByVersion therefore runs for that menu's key, not for
              // "ActionsMenuButton".
              Item = this.Container.BusinessItem.Menus["Actions"];
              // The explorer variant is used only when this container's data provider is the
              // application's start item.
              if (this.Container.ControlDataProvider == this.Container.ControlDataProvider.Portal.Application.StartItem)
              {
                re = new ExplorerActionElement(m_RibbonControl, m_MenuItems, this.Container.BusinessItem);
              }
              else
              {
                re = new ObjectActionsElement(m_RibbonControl, m_MenuItems);
              }
              re.Add(Item.Key, Item);
              break;

            case "NewItem":
            case "DropDownNew":
              if (Item.Enabled)
              {
                re = new PageGroupElement(m_RibbonControl, m_MenuItems);
                DropDownButtonMenuItem dditem = Item as DropDownButtonMenuItem;
                if (dditem != null)
                {
                  // Each drop-down entry goes into the "New" group with the drop-down as its
                  // parent, so a click can route back through DropDownMenuItem. Entries get
                  // minimize=0 but no reduce setting, unlike a single item.
                  foreach (OblaTec.BW2Browser.Tools.MenuItem itm in dditem.DropDownItems)
                  {
                    itm["RibbonProperties"] = "minimize=0;group=New;groupText=New";
                    ((PageGroupElement)re).Add(Item.Key, itm, dditem);
                  }
                }
                else
                {
                  Item["RibbonProperties"] = "minimize=0;reduce=0;group=New;groupText=New";
                  re.Add(Item.Key, Item);
                }
              }
              break;

            case "MarkItemRead":
            case "MarkItemUnRead":
              if (Item.Enabled)
              {
                re = new PageGroupElement(m_RibbonControl, m_MenuItems);
                Item["RibbonProperties"] = "minimize=0;reduce=0;group=ReadUnread;groupText=GridEnableMarkAsReadUnread";
                re.Add(Item.Key, Item);
              }
              break;

            case "DeleteItem":
            case "Delete":
              if (Item.Enabled)
              {
                re = new PageGroupElement(m_RibbonControl, m_MenuItems);
                Item["RibbonProperties"] = "minimize=0;reduce=0;group=Delete;groupText=Delete";
                re.Add(Item.Key, Item);
              }
              break;

            default:
              // Enabled items become page group entries unless their parent is the "Actions" menu;
              // those are left to the actions element.
              if (Item.Enabled && (Item.Parent == null || Item.Parent.Key != "Actions"))
              {
                re = new PageGroupElement(m_RibbonControl, m_MenuItems);
                re.Add(Item.Key, Item);
              }

              break;
          } //switch

          m_MenuItems.ClearByVersion(Item.Key);
        });
    }

    public override void AddAtPosition(OblaTec.BW2Browser.Tools.MenuItem Item, int Position, bool ShowCaption = false, int Cell = 0)
    {
      ExecuteInMainThread(
        () =>
        {
          QuickAccessToolbarElement qatmi = new QuickAccessToolbarElement(m_RibbonControl, m_MenuItems);
          // Inserts the item into the quick access toolbar at the given position. Items whose key
          // starts with "MainTab_" also mirror Enabled onto their bar item: set once here, then
          // kept in step by NavigationMenu_PropertyChanged.
          qatmi.Insert(Item.Key, Position, Item);
          if (Item.Key.StartsWith("MainTab_"))
          {
            Item.PropertyChanged += new OblaTec.BW2Browser.Tools.MenuItem.PropertyChangedEventHandler(NavigationMenu_PropertyChanged);
            RibbonMenuItem rmi = m_MenuItems.Find(Item.Key, Item);
            if (rmi != null)
            {
              rmi.BarItem.Enabled = Item.Enabled;
            }
          }
        });
    }

    public override void Remove(string key)
    {
      ExecuteInMainThread(
        () =>
        {
          // Removal by key is left to the collection.
          m_MenuItems.Clear(key);
        });
    }

    public override void Clear(bool RemoveItems = false)
    {
      ExecuteInMainThread(
        () =>
        {
          m_MenuItems.Clear();
        });
    }

    void NavigationMenu_PropertyChanged(OblaTec.BW2Browser.Tools.MenuItem sender, string PropertyName)
    {
      ExecuteInMainThread(
        () =>
        {
          // Only Enabled changes are copied. The bar item is looked up by key and menu item, and
          // nothing happens if it is not found.
          if (string.Compare(PropertyName, "Enabled") == 0)
          {
            // find bar item
            RibbonMenuItem rmi = m_MenuItems.Find(sender.Key, sender);
            if (rmi != null)
            {
              rmi.BarItem.Enabled = sender.Enabled;
            }
          }
        });
    }

    #region Ribbon Designer

    /// <summary>
    /// Raised by SetMenuProvider after the provider's menus are rebuilt.
    /// </summary>
    public event Action<IRibbon> OnRefresh;

    /// <summary>
    /// The designer methods take and return IComponent, so callers need no DevExpress types. The
    /// objects they return are the pages, groups and items to pass back to the Remove and Set
    /// methods.
    /// </summary>
    public IComponent AddPage(string text)
    {
      var page = new RibbonPage();
      ExecuteInMainThread(
        () =>
        {
          page.Text = text;
          m_RibbonControl.Pages.Add(page);
        });
      return page;
    }

    public void RemovePage(IComponent page)
    {
      ExecuteInMainThread(
        () =>
        {
          // Anything that is not a page of this ribbon is ignored. A removed page is disposed, and
          // errors are logged rather than thrown.
          var rp = page as RibbonPage;
          if (rp == null)
            return;
          try
          {
            if (!m_RibbonControl.Pages.Contains(rp))
              return;
            m_RibbonControl.Pages.Remove(rp);
            rp.Dispose();
          }
          catch (Exception e)
          {
            tsRibbon.Error(e, "Failed to RemovePage");
          }
        });
    }

    public IComponent AddPageGroup(IComponent page, string text, bool? showCaptionButton = null,
      bool? allowMinimize = null)
    {
      IComponent result = null;
      ExecuteInMainThread(
        () =>
        {
          // A null page and a non-page object both give ArgumentNullException. A page that belongs
          // to another ribbon gives ArgumentOutOfRangeException.
          var rp = page as RibbonPage;
          if (rp == null)
            throw new ArgumentNullException("page");
          if (!m_RibbonControl.Pages.Contains(rp))
            throw new ArgumentOutOfRangeException("page");
          var group = new RibbonPageGroup(text);
          // Each group gets a fresh GUID as its Name, so names never clash. A null flag leaves the
          // DevExpress default in place.
          group.Name = Guid.NewGuid().ToString();
          if (showCaptionButton.HasValue)
          {
            group.ShowCaptionButton = showCaptionButton.Value;
          }
          if (allowMinimize.HasValue)
          {
            group.AllowMinimize = allowMinimize.Value;
          }
          rp.Groups.Add(group);
          result = group;
        });
      return result;
    }

    public void RemovePageGroup(IComponent group)
    {
      ExecuteInMainThread(
        () =>
        {
          // The group must be a RibbonPageGroup attached to a page of this ribbon; anything else
          // is ignored.
          var rpg = group as RibbonPageGroup;
          if (rpg == null)
            return;
          var rp = rpg.Page;
          if (rp == null)
            return;
          try
          {
            if (!m_RibbonControl.Pages.Contains(rp))
              return;
            rp.Groups.Remove(rpg);
            group.Dispose();
          }
          catch (Exception e)
          {
            tsRibbon.Error(e, "Failed to RemovePageGroup");
          }
        });
    }

    public IComponent AddBarButtonItem()
    {
      var barButtonItem = new BarButtonItem();
      ExecuteInMainThread(
        () =>
        {
          // The item is registered with the ribbon but placed in no group; the caller must link
          // it.
          m_RibbonControl.Items.Add(barButtonItem);
        });
      return barButtonItem;
    }

    public IComponent AddBarEditItem()
    {
      var barEditItem = new BarEditItem();
      ExecuteInMainThread(
        () =>
        {
          m_RibbonControl.Items.Add(barEditItem);
        });
      return barEditItem;
    }

    public IComponent AddBarCheckItem(IComponent group, string caption, Action<bool> action, Image glyph = null,
      Image largeGlyph = null)
    {
      IComponent result = null;
      ExecuteInMainThread(() =>
      {
        var ppg = group as RibbonPageGroup;
        if (ppg == null)
        {
          throw new ArgumentNullException("group");
        }
        var rp = ppg.Page;
        if (!m_RibbonControl.Pages.Contains(rp))
          throw new ArgumentOutOfRangeException("page");
        var barCheckItem = new BarCheckItem();
        barCheckItem.Name = Guid.NewGuid().ToString();
        barCheckItem.Glyph = glyph;
        barCheckItem.LargeGlyph = largeGlyph;
        m_RibbonControl.Items.Add(barCheckItem);
        // The caption is set on the group's link, not on the item.
        ppg.ItemLinks.Add(barCheckItem).Caption = caption;
        barCheckItem.ItemClick += (s, e) =>
        {
          // The handler passes the item's Checked value, as read during the click event, to the
          // caller's action.
          action((e.Item as BarCheckItem).Checked);
        };
        result = barCheckItem;
      });
      return result;
    }

    public void SetBarCheckItemValue(IComponent item, bool value)
    {
      ExecuteInMainThread(
        () =>
        {
          var barCheckItem = item as BarCheckItem;
          if (barCheckItem == null)
            return;
          // Items not registered with this ribbon are ignored.
          if (!m_RibbonControl.Items.Contains(barCheckItem))
            return;
          barCheckItem.Checked = value;
        });
    }

    public void RemoveItem(IComponent item)
    {
      ExecuteInMainThread(
        () =>
        {
          var bi = item as BarItem;
          if (bi == null)
            return;
          if (!m_RibbonControl.Items.Contains(bi))
            return;
          try
          {
            // Links[0] is taken each time because removing a link shifts the rest. The loop ends
            // when the item has no links left, and only then is the item removed and disposed.
            while (bi.Links.Count > 0)
            {
              var link = bi.Links[0];
              bi.Links.Remove(link);
              link.Dispose();
            }

            m_RibbonControl.Items.Remove(bi);
            item.Dispose();
          }
          catch (Exception e)
          {
            tsRibbon.Error(e, "Failed to RemovePageGroup");
          }
        });
    }

    public Control GetInnerControl()
    {
      return m_RibbonControl;
    }

    #endregion

    /// <summary>
    /// Static, so every Ribbon logs to the same "Client.Controls" trace source.
    /// </summary>
    protected static TraceSource tsRibbon = new TraceSource("Client.Controls");

    class CustomRibbonControl : RibbonControl
    {
      /// <summary>
      /// Replaces the view info so the custom quick access toolbar and group layout classes below
      /// are used.
      /// </summary>
      protected override DevExpress.XtraBars.Ribbon.ViewInfo.RibbonViewInfo CreateViewInfo()
      {
        return new CustomRibbonViewInfo(this);
      }
    }

    class CustomRibbonViewInfo : DevExpress.XtraBars.Ribbon.ViewInfo.RibbonViewInfo
    {
      public CustomRibbonViewInfo(RibbonControl ribbon) : base(ribbon) { }

      protected override DevExpress.XtraBars.Ribbon.ViewInfo.RibbonQuickAccessToolbarViewInfo CreateToolbarInfo()
      {
        return new CustomRibbonQuickAccessToolBarViewInfo(Ribbon.Toolbar);
      }

      protected override DevExpress.XtraBars.Ribbon.ViewInfo.RibbonPageGroupLayoutCalculator CreateGroupLayoutCalculator(RibbonPageGroupViewInfo pageInfo)
      {
        return new CustomRibbonPageGroupComplexLayoutCalculator(pageInfo);
      }

    }

    class CustomRibbonPageGroupComplexLayoutCalculator :
        DevExpress.XtraBars.Ribbon.ViewInfo.RibbonPageGroupComplexLayoutCalculator
    {
      public CustomRibbonPageGroupComplexLayoutCalculator(DevExpress.XtraBars.Ribbon.ViewInfo.RibbonPageGroupViewInfo groupInfo)
        : base(groupInfo) { }

      /// <summary>
      /// Hides the base ViewInfo with a typed version; it is null when the group's view info is not
      /// a CustomRibbonViewInfo.
      /// </summary>
      public new CustomRibbonViewInfo ViewInfo { get { return this.GroupInfo.ViewInfo as CustomRibbonViewInfo; } }

      /// <summary>
      /// An empty group returns 0. A group with one or two items, or whose Tag hints disallow
      /// reducing, returns 1. Other groups, and view info that is not a RibbonPageGroupViewInfo,
      /// use the base reduction.
      /// </summary>
      protected override int Reduce()
      {
        if (this.GroupInfo.Items.Count == 0)
          return 0;
        var groupInfo = GroupInfo as RibbonPageGroupViewInfo;
        if (groupInfo == null)
          return base.Reduce();
        if (this.GroupInfo.Items.Count < 3)
          return 1;
        var hints = groupInfo.PageGroup.Tag as MenuItemRibbonHints;
        if (hints != null)
        {
          if (!hints.AllowReduce)
            return 1;
        }
        return base.Reduce();
      }
    }

    class CustomRibbonQuickAccessToolBarViewInfo : DevExpress.XtraBars.Ribbon.ViewInfo.RibbonQuickAccessToolbarViewInfo
    {
      public CustomRibbonQuickAccessToolBarViewInfo(DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbar toolbar) : base(toolbar) { }

      protected override void CreateItemsViewInfo()
      {
        base.CreateItemsViewInfo();
        // After the base builds the item view infos, SmallWithText is added to each one's allowed
        // styles, so quick access items may show a caption beside the small image.
        foreach (RibbonItemViewInfo link in Items)
        {
          link.AllowedStyles |= RibbonItemStyles.SmallWithText;
        }
      }
    }
  }
}
