using DevExpress.Data;
using DevExpress.XtraNavBar;
using System.ComponentModel;
using Nortavex.Controls.BW2Control;

namespace Nortavex.Controls.Explorer {
	partial class NavigationControl {
		private System.ComponentModel.IContainer components = null;
		
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) components.Dispose();
			base.Dispose(disposing);
		}
		
		void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.favoritesNavBarControl = new DevExpress.XtraNavBar.NavBarControl();
            this.itemFoldersControl = new Nortavex.Controls.Explorer.ItemFoldersControl();
            this.navBarControl = new DevExpress.XtraNavBar.NavBarControl();
            this.Root = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgNavigation = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciItemFolders = new DevExpress.XtraLayout.LayoutControlItem();
            this.splitterItemFoldres = new DevExpress.XtraLayout.SplitterItem();
            this.favoritesLayoutControlItem = new DevExpress.XtraLayout.LayoutControlItem();
            this.navigationItemBarManager = new DevExpress.XtraBars.BarManager(this.components);
            this.navigationItemPopupMenu = new DevExpress.XtraBars.PopupMenu(this.components);
            this.barDockControlTop = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlRight = new DevExpress.XtraBars.BarDockControl();
            this.dockManager = new DevExpress.XtraBars.Docking.DockManager(this.components);
            this.navigationDockPanel = new DevExpress.XtraBars.Docking.DockPanel();
            this.dockPanel1_Container = new DevExpress.XtraBars.Docking.ControlContainer();
            this.formHostControl = new Nortavex.Controls.BW2Control.FormHostControl();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.favoritesNavBarControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.navBarControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgNavigation)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciItemFolders)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItemFoldres)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.favoritesLayoutControlItem)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.navigationItemBarManager)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.navigationItemPopupMenu)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dockManager)).BeginInit();
            this.navigationDockPanel.SuspendLayout();
            this.dockPanel1_Container.SuspendLayout();
            this.SuspendLayout();
            // 
            // layoutControl
            // 
            this.layoutControl.Controls.Add(this.favoritesNavBarControl);
            this.layoutControl.Controls.Add(this.itemFoldersControl);
            this.layoutControl.Controls.Add(this.navBarControl);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.LookAndFeel.SkinName = "Office 2013";
            this.layoutControl.LookAndFeel.UseDefaultLookAndFeel = false;
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(228, 302, 650, 400);
            this.layoutControl.OptionsView.UseDefaultDragAndDropRendering = false;
            this.layoutControl.Root = this.Root;
            this.layoutControl.Size = new System.Drawing.Size(364, 469);
            this.layoutControl.TabIndex = 3;
            this.layoutControl.Text = "layoutControl1";
            // 
            // favoritesNavBarControl
            // 
            this.favoritesNavBarControl.Location = new System.Drawing.Point(2, 331);
            this.favoritesNavBarControl.Name = "favoritesNavBarControl";
            this.favoritesNavBarControl.NavigationPaneMaxVisibleGroups = 0;
            this.favoritesNavBarControl.OptionsNavPane.ExpandedWidth = 360;
            this.favoritesNavBarControl.OptionsNavPane.GroupImageShowMode = DevExpress.XtraNavBar.GroupImageShowMode.InCollapsedState;
            this.favoritesNavBarControl.OptionsNavPane.ShowExpandButton = false;
            this.favoritesNavBarControl.OptionsNavPane.ShowOverflowButton = false;
            this.favoritesNavBarControl.OptionsNavPane.ShowOverflowPanel = false;
            this.favoritesNavBarControl.OptionsNavPane.ShowSplitter = false;
            this.favoritesNavBarControl.PaintStyleKind = DevExpress.XtraNavBar.NavBarViewKind.NavigationPane;
            this.navigationItemBarManager.SetPopupContextMenu(this.favoritesNavBarControl, this.navigationItemPopupMenu);
            this.favoritesNavBarControl.Size = new System.Drawing.Size(360, 136);
            this.favoritesNavBarControl.StoreDefaultPaintStyleName = true;
            this.favoritesNavBarControl.TabIndex = 7;
            this.favoritesNavBarControl.Text = "favoritesNavBarControl";
            // 
            // itemFoldersControl
            // 
            this.itemFoldersControl.Location = new System.Drawing.Point(2, 165);
            this.itemFoldersControl.Name = "itemFoldersControl";
            this.itemFoldersControl.Size = new System.Drawing.Size(360, 162);
            this.itemFoldersControl.TabIndex = 6;
            // 
            // navBarControl
            // 
            this.navBarControl.Location = new System.Drawing.Point(2, 2);
            this.navBarControl.Name = "navBarControl";
            this.navBarControl.OptionsNavPane.ExpandedWidth = 360;
            this.navBarControl.PaintStyleKind = DevExpress.XtraNavBar.NavBarViewKind.NavigationPane;
            this.navigationItemBarManager.SetPopupContextMenu(this.navBarControl, this.navigationItemPopupMenu);
            this.navBarControl.Size = new System.Drawing.Size(360, 147);
            this.navBarControl.StoreDefaultPaintStyleName = true;
            this.navBarControl.TabIndex = 4;
            this.navBarControl.Text = "navBarControl";
            // 
            // Root
            // 
            this.Root.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.Root.GroupBordersVisible = false;
            this.Root.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgNavigation});
            this.Root.Name = "Root";
            this.Root.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.Root.Size = new System.Drawing.Size(364, 469);
            this.Root.TextVisible = false;
            // 
            // lcgNavigation
            // 
            this.lcgNavigation.AppearanceGroup.BackColor = System.Drawing.Color.White;
            this.lcgNavigation.AppearanceGroup.Options.UseBackColor = true;
            this.lcgNavigation.GroupBordersVisible = false;
            this.lcgNavigation.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem1,
            this.lciItemFolders,
            this.splitterItemFoldres,
            this.favoritesLayoutControlItem});
            this.lcgNavigation.Location = new System.Drawing.Point(0, 0);
            this.lcgNavigation.Name = "lcgNavigation";
            this.lcgNavigation.Size = new System.Drawing.Size(364, 469);
            this.lcgNavigation.TextVisible = false;
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.AppearanceItemCaption.BackColor = System.Drawing.Color.White;
            this.layoutControlItem1.AppearanceItemCaption.Options.UseBackColor = true;
            this.layoutControlItem1.Control = this.navBarControl;
            this.layoutControlItem1.Location = new System.Drawing.Point(0, 0);
            this.layoutControlItem1.Name = "layoutControlItem1";
            this.layoutControlItem1.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.layoutControlItem1.Size = new System.Drawing.Size(364, 151);
            this.layoutControlItem1.MinSize = new System.Drawing.Size(200, 151);
            this.layoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem1.TextVisible = false;
            // 
            // lciItemFolders
            // 
            this.lciItemFolders.AppearanceItemCaption.BackColor = System.Drawing.Color.White;
            this.lciItemFolders.AppearanceItemCaption.Options.UseBackColor = true;
            this.lciItemFolders.Control = this.itemFoldersControl;
            this.lciItemFolders.Location = new System.Drawing.Point(0, 163);
            this.lciItemFolders.Name = "lciItemFolders";
            this.lciItemFolders.Size = new System.Drawing.Size(364, 166);
            this.lciItemFolders.TextSize = new System.Drawing.Size(0, 0);
            this.lciItemFolders.TextVisible = false;
            // 
            // splitterItemFoldres
            // 
            this.splitterItemFoldres.AllowHotTrack = true;
            this.splitterItemFoldres.FixedStyle = DevExpress.XtraLayout.SplitterItemFixedStyles.LeftTop;
            this.splitterItemFoldres.Location = new System.Drawing.Point(0, 151);
            this.splitterItemFoldres.Name = "splitterItemFoldres";
            this.splitterItemFoldres.Size = new System.Drawing.Size(364, 12);
            // 
            // favoritesLayoutControlItem
            // 
            this.favoritesLayoutControlItem.Control = this.favoritesNavBarControl;
            this.favoritesLayoutControlItem.Location = new System.Drawing.Point(0, 329);
            this.favoritesLayoutControlItem.MaxSize = new System.Drawing.Size(0, 140);
            this.favoritesLayoutControlItem.MinSize = new System.Drawing.Size(14, 140);
            this.favoritesLayoutControlItem.Name = "favoritesLayoutControlItem";
            this.favoritesLayoutControlItem.Size = new System.Drawing.Size(364, 140);
            this.favoritesLayoutControlItem.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.favoritesLayoutControlItem.TextSize = new System.Drawing.Size(0, 0);
            this.favoritesLayoutControlItem.TextVisible = false;
            // 
            // navigationItemBarManager
            // 
            this.navigationItemBarManager.DockControls.Add(this.barDockControlTop);
            this.navigationItemBarManager.DockControls.Add(this.barDockControlBottom);
            this.navigationItemBarManager.DockControls.Add(this.barDockControlLeft);
            this.navigationItemBarManager.DockControls.Add(this.barDockControlRight);
            this.navigationItemBarManager.DockManager = this.dockManager;
            this.navigationItemBarManager.Form = this;
            this.navigationItemBarManager.MaxItemId = 3;
            this.navigationItemPopupMenu.Manager = this.navigationItemBarManager;
            this.navigationItemPopupMenu.Name = "navigationItemPopupMenu";
            // 
            // barDockControlTop
            // 
            this.barDockControlTop.CausesValidation = false;
            this.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.barDockControlTop.Location = new System.Drawing.Point(0, 0);
            this.barDockControlTop.Manager = this.navigationItemBarManager;
            this.barDockControlTop.Size = new System.Drawing.Size(843, 0);
            // 
            // barDockControlBottom
            // 
            this.barDockControlBottom.CausesValidation = false;
            this.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.barDockControlBottom.Location = new System.Drawing.Point(0, 511);
            this.barDockControlBottom.Manager = this.navigationItemBarManager;
            this.barDockControlBottom.Size = new System.Drawing.Size(843, 0);
            // 
            // barDockControlLeft
            // 
            this.barDockControlLeft.CausesValidation = false;
            this.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.barDockControlLeft.Location = new System.Drawing.Point(0, 0);
            this.barDockControlLeft.Manager = this.navigationItemBarManager;
            this.barDockControlLeft.Size = new System.Drawing.Size(0, 511);
            // 
            // barDockControlRight
            // 
            this.barDockControlRight.CausesValidation = false;
            this.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right;
            this.barDockControlRight.Location = new System.Drawing.Point(843, 0);
            this.barDockControlRight.Manager = this.navigationItemBarManager;
            this.barDockControlRight.Size = new System.Drawing.Size(0, 511);
            // 
            // dockManager
            // 
            this.dockManager.Form = this;
            this.dockManager.MenuManager = this.navigationItemBarManager;
            this.dockManager.RootPanels.AddRange(new DevExpress.XtraBars.Docking.DockPanel[] {
            this.navigationDockPanel});
            this.dockManager.TopZIndexControls.AddRange(new string[] {
            "DevExpress.XtraBars.BarDockControl",
            "DevExpress.XtraBars.StandaloneBarDockControl",
            "System.Windows.Forms.MenuStrip",
            "System.Windows.Forms.StatusStrip",
            "System.Windows.Forms.StatusBar",
            "DevExpress.XtraBars.Ribbon.RibbonStatusBar",
            "DevExpress.XtraBars.Ribbon.RibbonControl",
            "DevExpress.XtraBars.Navigation.OfficeNavigationBar",
            "DevExpress.XtraBars.Navigation.TileNavPane",
            "DevExpress.XtraBars.TabFormControl",
            "DevExpress.XtraBars.FluentDesignSystem.FluentDesignFormControl",
            "DevExpress.XtraBars.ToolbarForm.ToolbarFormControl"});
            // 
            // navigationDockPanel
            // 
            this.navigationDockPanel.Controls.Add(this.dockPanel1_Container);
            this.navigationDockPanel.Dock = DevExpress.XtraBars.Docking.DockingStyle.Left;
            this.navigationDockPanel.ID = new System.Guid("7bcb865c-aa85-4039-9847-0c119491f911");
            this.navigationDockPanel.Location = new System.Drawing.Point(0, 0);
            this.navigationDockPanel.Name = "navigationDockPanel";
            this.navigationDockPanel.Options.AllowDockAsTabbedDocument = false;
            this.navigationDockPanel.Options.AllowDockBottom = false;
            this.navigationDockPanel.Options.AllowDockFill = false;
            this.navigationDockPanel.Options.AllowDockRight = false;
            this.navigationDockPanel.Options.AllowDockTop = false;
            this.navigationDockPanel.Options.AllowFloating = false;
            this.navigationDockPanel.Options.FloatOnDblClick = false;
            this.navigationDockPanel.Options.ShowCloseButton = false;
            this.navigationDockPanel.Options.ShowMaximizeButton = false;
            this.navigationDockPanel.OriginalSize = new System.Drawing.Size(373, 200);
            this.navigationDockPanel.Size = new System.Drawing.Size(373, 511);
            this.navigationDockPanel.Text = "Navigation";
            // 
            // dockPanel1_Container
            // 
            this.dockPanel1_Container.Controls.Add(this.layoutControl);
            this.dockPanel1_Container.Location = new System.Drawing.Point(4, 38);
            this.dockPanel1_Container.Name = "dockPanel1_Container";
            this.dockPanel1_Container.Size = new System.Drawing.Size(364, 469);
            this.dockPanel1_Container.TabIndex = 0;
            // 
            // formHostControl
            // 
            this.formHostControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.formHostControl.Location = new System.Drawing.Point(373, 0);
            this.formHostControl.Name = "formHostControl";
            this.formHostControl.Size = new System.Drawing.Size(470, 511);
            this.formHostControl.TabIndex = 8;
            // 
            // NavigationControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.formHostControl);
            this.Controls.Add(this.navigationDockPanel);
            this.Controls.Add(this.barDockControlLeft);
            this.Controls.Add(this.barDockControlRight);
            this.Controls.Add(this.barDockControlBottom);
            this.Controls.Add(this.barDockControlTop);
            this.LookAndFeel.SkinName = "Office 2013";
            this.LookAndFeel.UseDefaultLookAndFeel = false;
            this.Name = "NavigationControl";
            this.Size = new System.Drawing.Size(843, 511);
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.favoritesNavBarControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.navBarControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgNavigation)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciItemFolders)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.splitterItemFoldres)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.favoritesLayoutControlItem)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.navigationItemBarManager)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.navigationItemPopupMenu)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dockManager)).EndInit();
            this.navigationDockPanel.ResumeLayout(false);
            this.dockPanel1_Container.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

		}

		private DevExpress.XtraLayout.LayoutControl layoutControl;
		private DevExpress.XtraNavBar.NavBarControl navBarControl;
		private Nortavex.Controls.Explorer.ItemFoldersControl itemFoldersControl;
		private DevExpress.XtraLayout.LayoutControlGroup Root;
		private DevExpress.XtraLayout.LayoutControlGroup lcgNavigation;
		private DevExpress.XtraBars.BarManager navigationItemBarManager;
		private DevExpress.XtraBars.BarDockControl barDockControlTop;
		private DevExpress.XtraBars.BarDockControl barDockControlBottom;
		private DevExpress.XtraBars.BarDockControl barDockControlLeft;
		private DevExpress.XtraBars.BarDockControl barDockControlRight;
		private DevExpress.XtraBars.PopupMenu navigationItemPopupMenu;
		private Nortavex.Controls.BW2Control.FormHostControl formHostControl;
		private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
		private DevExpress.XtraLayout.LayoutControlItem lciItemFolders;
		private DevExpress.XtraLayout.SplitterItem splitterItemFoldres;
		private DevExpress.XtraBars.Docking.DockManager dockManager;
		private DevExpress.XtraBars.Docking.DockPanel navigationDockPanel;
		private DevExpress.XtraBars.Docking.ControlContainer dockPanel1_Container;
		private DevExpress.XtraNavBar.NavBarControl favoritesNavBarControl;
		private DevExpress.XtraLayout.LayoutControlItem favoritesLayoutControlItem;
	}
}
