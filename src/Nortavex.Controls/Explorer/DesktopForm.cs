/*
 * Hosts desktop widgets as dock panels on a borderless, non-top-level form that is embedded in
 * another control. Init reuses a panel already present with the item's GUID, or else adds a new
 * left-docked one. It then wraps the widget's control in a host with a toolbar and records the
 * item under the panel name. Panel visibility is mirrored into each item's IsVisible flag, so
 * RefreshItems refreshes only the shown widgets. Saving the layout also asks widgets that
 * implement ISaveSettings to save their own settings.
 */
using DevExpress.XtraBars;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraEditors;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Nortavex.Controls.Helpers;

namespace Nortavex.Controls.Explorer
{
    internal class DesktopForm : XtraForm
    {
        /// <summary>
        /// Навигация
        /// </summary>
        public event Action<DesktopItemInfo> OnNavigationItem;

        /// <summary>
        /// Keyed by panel name, which Init sets to the widget instance's full type name.
        /// Dictionary.Add therefore throws if two items share the same instance type.
        /// </summary>
        private IDictionary<string, DesktopItemInfo> desktopItems = new Dictionary<string, DesktopItemInfo>();
        public static readonly Size DesktopMinimumSize = new Size(1280, 720);

        private DevExpress.XtraBars.Docking.DockManager dockManager;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Cleared by RestoreDefaultLayout. While it is false, every later Init call hides each
        /// panel it sets up, whatever the item's own visibility.
        /// </summary>
        private bool PresetLayoutSettingsExists = true;

        public DesktopForm()
        {
            InitializeComponent();
            FormBorderStyle = FormBorderStyle.None;
            TopLevel = false;
            MinimumSize = DesktopMinimumSize;
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.dockManager = new DevExpress.XtraBars.Docking.DockManager(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.dockManager)).BeginInit();
            this.SuspendLayout();
            this.dockManager.Form = this;
            this.dockManager.TopZIndexControls.AddRange(new string[] {
            "DevExpress.XtraBars.BarDockControl",
            "DevExpress.XtraBars.StandaloneBarDockControl",
            "System.Windows.Forms.StatusBar",
            "System.Windows.Forms.MenuStrip",
            "System.Windows.Forms.StatusStrip",
            "DevExpress.XtraBars.Ribbon.RibbonStatusBar",
            "DevExpress.XtraBars.Ribbon.RibbonControl",
            "DevExpress.XtraBars.Navigation.OfficeNavigationBar",
            "DevExpress.XtraBars.Navigation.TileNavPane",
            "DevExpress.XtraBars.TabFormControl",
            "DevExpress.XtraBars.FluentDesignSystem.FluentDesignFormControl"});
            this.ClientSize = new System.Drawing.Size(852, 375);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.LookAndFeel.SkinName = "Office 2013";
            this.LookAndFeel.UseDefaultLookAndFeel = false;
            this.Name = "DesktopForm";
            ((System.ComponentModel.ISupportInitialize)(this.dockManager)).EndInit();
            this.ResumeLayout(false);

        }

        public void Init(Color baseColor, Image navigationImage, Image refreshImage, IEnumerable<DesktopItemInfo> items)
        {
            foreach (var item in items)
            {
                // Guid.Parse throws if ItemGuid is not a valid GUID string.
                var panel = dockManager.Panels
                   .Where(k => k.ID == Guid.Parse(item.ItemGuid))
                   .FirstOrDefault();

                if (panel == null)
                {
                    panel = dockManager.AddPanel(DockingStyle.Left);
                }

                panel.Appearance.BorderColor = baseColor;
                panel.Text = item.Text;
                panel.ImageOptions.Image = item.Image;
                panel.ID = Guid.Parse(item.ItemGuid);
                // The panel name links the panel to its dictionary entry. ShowItem and
                // SaveLayoutToStream find items through it.
                panel.Name = item.Instance.GetType().FullName;

                //панель
                var host = new DesktopItemHost();
                host.Dock = DockStyle.Fill;
                host.Parent = panel;
                InitToolBar(host, item, navigationImage, refreshImage);

                var control = item.Instance.GetControl();
                control.Dock = DockStyle.Fill;
                control.Parent = host;

                if (!item.IsVisible || !PresetLayoutSettingsExists)
                {
                    panel.Visibility = DockVisibility.Hidden;
                }

                // The flag follows the panel's visibility, and RefreshItems skips hidden widgets.
                panel.VisibilityChanged += (s, e) =>
                {
                    item.IsVisible = e.Visibility != DockVisibility.Hidden;
                };

                desktopItems.Add(panel.Name, item);
            }
        }

        public void ShowItem(string key)
        {
            this.SafeInvoke(c =>
            {
                // The key is compared with the panel ID's default string form, lowercase
                // hyphenated digits. An unknown key does nothing, and a matched panel is shown and
                // its widget refreshed at once.
                var panel = dockManager.Panels.ToList()
                    .Where(w => w.ID.ToString() == key)
                    .FirstOrDefault();

                if (panel != null)
                {
                    panel.Visibility = DockVisibility.Visible;
                    desktopItems[panel.Name].RefreshAction?.Action(this, new EventArgs());
                }
            }, true);
        }

        public void RefreshItems()
        {
            this.SafeInvoke(c =>
            {
                foreach (var item in desktopItems.Values)
                {
                    if (item.IsVisible)
                    {
                        item.RefreshAction?.Action(this, new EventArgs());
                    }
                }
            }, true);
        }

        private void InitToolBar(DesktopItemHost host, DesktopItemInfo info, Image navigationImage, Image refreshImage)
        {
            if (info.AddToolBarOpenAction)
            {
                // The open button raises OnNavigationItem with this item.
                host.AddAction(new DesktopItemActionButtonInfo() { Image = navigationImage, Action = (s, e) => OnNavigationItem(info) }, true);
            }
            if (info.RefreshAction != null)
            {
                // The shared refresh image is written into the item's own RefreshAction, replacing
                // any image it already had.
                info.RefreshAction.Image = refreshImage;
                host.AddAction(info.RefreshAction, true);
            }

            host.AddActions(info.Actions);
        }

        public void RestoreLayoutFromStream(Stream stream)
        {
            dockManager.RestoreLayoutFromStream(stream);
        }
        public void RestoreDefaultLayout()
        {
            PresetLayoutSettingsExists = false;
        }

        public void SaveLayoutToStream(Stream stream)
        {
            dockManager.SaveLayoutToStream(stream);

            // After the dock layout is saved, each panel linked to a widget that implements
            // ISaveSettings has that widget save its own settings.
            var panelNames = dockManager.Panels.ToList();

            foreach (var panel in panelNames)
            {
                if (!string.IsNullOrEmpty(panel.Name) && desktopItems.ContainsKey(panel.Name))
                {
                    var item = desktopItems[panel.Name];

                    if (item != default(DesktopItemInfo) && item.Instance is ISaveSettings)
                    {
                        (item.Instance as ISaveSettings).SaveWidgetSettings();
                    }
                }
            }
        }
    }

    public class DesktopGroupInfo : CaptionInfo
    {
        public ICollection<DesktopItemInfo> Items { get; set; }
    }

    public abstract class DesktopItemActionInfo : CaptionInfo
    {
    }

    internal class DesktopItemActionCheckedButtonInfo : DesktopItemActionInfo
    {
        public Action<object, ItemClickEventArgs> Action { get; set; }
        public bool Checked { get; set; }
        public string Name { get; set; }
    }
}
