namespace Nortavex.Controls
{
    partial class TitleContenHtmlViewerControl
    {
        private System.ComponentModel.IContainer components;
        private DevExpress.XtraLayout.LayoutControl layoutControl;
        private DevExpress.XtraLayout.LayoutControlGroup lcgRoot;
        private System.Windows.Forms.WebBrowser wbTitle;
        private DevExpress.XtraLayout.LayoutControlGroup lcgTitle;
        private DevExpress.XtraLayout.LayoutControlItem lciTitle;
        private System.Windows.Forms.WebBrowser wbBody;
        private DevExpress.XtraLayout.LayoutControlItem lciBody;
        private DevExpress.XtraBars.BarManager barManager;
        private DevExpress.XtraBars.BarDockControl barDockControlTop;
        private DevExpress.XtraBars.BarDockControl barDockControlBottom;
        private DevExpress.XtraBars.BarDockControl barDockControlLeft;
        private DevExpress.XtraBars.BarDockControl barDockControlRight;
        private DevExpress.XtraBars.BarButtonItem bbiCopy;
        private DevExpress.XtraBars.BarButtonItem bbiPrint;
        private DevExpress.XtraBars.PopupMenu pmMain;
        private DevExpress.XtraBars.BarButtonItem bbiSavePicture;
        private DevExpress.XtraBars.PopupMenu pmDocument;
        private DevExpress.XtraEditors.SimpleButton sbTitleExpanded;
        private DevExpress.XtraLayout.LayoutControlGroup lcgTitleGroup;
        private DevExpress.XtraLayout.LayoutControlItem layoutControlItem1;
        private DevExpress.XtraLayout.SimpleLabelItem sliTitle;
        private DevExpress.XtraEditors.XtraScrollableControl scTitle;
        private DevExpress.XtraEditors.XtraScrollableControl scBody;

        /// <summary>
        /// Освобождает используемые ресурсы
        /// </summary>
        /// <param name="disposing">true, если управляемые ресурсы должны быть освобождены</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TitleContenHtmlViewerControl));
            this.layoutControl = new DevExpress.XtraLayout.LayoutControl();
            this.scTitle = new DevExpress.XtraEditors.XtraScrollableControl();
            this.scBody = new DevExpress.XtraEditors.XtraScrollableControl();
            this.wbBody = new System.Windows.Forms.WebBrowser();
            this.wbTitle = new System.Windows.Forms.WebBrowser();
            this.sbTitleExpanded = new DevExpress.XtraEditors.SimpleButton();
            this.lcgRoot = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcgTitle = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lciTitle = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciBody = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcgTitleGroup = new DevExpress.XtraLayout.LayoutControlGroup();
            this.layoutControlItem1 = new DevExpress.XtraLayout.LayoutControlItem();
            this.sliTitle = new DevExpress.XtraLayout.SimpleLabelItem();
            this.barManager = new DevExpress.XtraBars.BarManager(this.components);
            this.pmMain = new DevExpress.XtraBars.PopupMenu(this.components);
            this.bbiCopy = new DevExpress.XtraBars.BarButtonItem();
            this.bbiPrint = new DevExpress.XtraBars.BarButtonItem();
            this.bbiSavePicture = new DevExpress.XtraBars.BarButtonItem();
            this.barDockControlTop = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlRight = new DevExpress.XtraBars.BarDockControl();
            this.pmDocument = new DevExpress.XtraBars.PopupMenu(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).BeginInit();
            this.layoutControl.SuspendLayout();
            this.scTitle.SuspendLayout();
            this.scBody.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgTitle)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciTitle)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBody)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgTitleGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliTitle)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.barManager)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pmMain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pmDocument)).BeginInit();
            this.SuspendLayout();
            // 
            // layoutControl
            // 
            this.layoutControl.AllowCustomization = false;
            this.layoutControl.Controls.Add(this.wbBody);
            this.layoutControl.Controls.Add(this.wbTitle);
            this.layoutControl.Controls.Add(this.sbTitleExpanded);
            this.layoutControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl.Location = new System.Drawing.Point(0, 0);
            this.layoutControl.Name = "layoutControl";
            this.layoutControl.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(756, 362, 650, 400);
            this.layoutControl.Root = this.lcgRoot;
            this.layoutControl.Size = new System.Drawing.Size(595, 469);
            this.layoutControl.TabIndex = 0;
            // 
            // scTitle
            // 
            this.scTitle.Controls.Add(this.wbTitle);
            this.scTitle.Appearance.BackColor = System.Drawing.Color.White;
            this.scTitle.Appearance.Options.UseBackColor = true;
            this.scTitle.Dock = System.Windows.Forms.DockStyle.None;
            this.scTitle.AlwaysScrollActiveControlIntoView = false;
            this.scTitle.Name = "scTitle";
            // 
            // scBody
            // 
            this.scBody.Controls.Add(this.wbBody);
            this.scBody.Appearance.BackColor = System.Drawing.Color.White;
            this.scBody.Appearance.Options.UseBackColor = true;
            this.scBody.Dock = System.Windows.Forms.DockStyle.None;
            this.scBody.AlwaysScrollActiveControlIntoView = false;
            this.scBody.Name = "scBody";
            // 
            // wbBody
            // 
            this.wbBody.Location = new System.Drawing.Point(0, 0);
            this.wbBody.Margin = new System.Windows.Forms.Padding(0);
            this.wbBody.MinimumSize = new System.Drawing.Size(20, 20);
            this.wbBody.Name = "wbBody";
            this.barManager.SetPopupContextMenu(this.wbBody, this.pmMain);
            this.wbBody.Size = new System.Drawing.Size(591, 436);
            this.wbBody.TabIndex = 5;
            this.wbBody.WebBrowserShortcutsEnabled = false;
            // 
            // wbTitle
            // 
            this.wbTitle.Location = new System.Drawing.Point(0, 0);
            this.wbTitle.Margin = new System.Windows.Forms.Padding(0);
            this.wbTitle.MinimumSize = new System.Drawing.Size(20, 20);
            this.wbTitle.Name = "wbTitle";
            this.barManager.SetPopupContextMenu(this.wbTitle, this.pmMain);
            this.wbTitle.Size = new System.Drawing.Size(589, 150);
            this.wbTitle.TabIndex = 4;
            this.wbTitle.Url = new System.Uri("", System.UriKind.Relative);
            this.wbTitle.WebBrowserShortcutsEnabled = false;
            // 
            // sbTitleExpanded
            // 
            this.sbTitleExpanded.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopLeft;
            this.sbTitleExpanded.Location = new System.Drawing.Point(569, 2);
            this.sbTitleExpanded.Name = "sbTitleExpanded";
            this.sbTitleExpanded.Size = new System.Drawing.Size(24, 22);
            this.sbTitleExpanded.StyleController = this.layoutControl;
            this.sbTitleExpanded.TabIndex = 12;
            this.sbTitleExpanded.Text = "˅";
            this.sbTitleExpanded.Click += new System.EventHandler(this.TitleExpandedClick);
            // 
            // lcgRoot
            // 
            this.lcgRoot.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.False;
            this.lcgRoot.GroupBordersVisible = false;
            this.lcgRoot.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcgTitle,
            this.lciBody,
            this.lcgTitleGroup});
            this.lcgRoot.Name = "Root";
            this.lcgRoot.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgRoot.Size = new System.Drawing.Size(595, 469);
            this.lcgRoot.TextVisible = false;
            // 
            // lcgTitle
            // 
            this.lcgTitle.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.False;
            this.lcgTitle.ExpandButtonVisible = true;
            this.lcgTitle.Expanded = false;
            this.lcgTitle.GroupBordersVisible = false;
            this.lcgTitle.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText;
            this.lcgTitle.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lciTitle});
            this.lcgTitle.Location = new System.Drawing.Point(0, 26);
            this.lcgTitle.Name = "lcgTitle";
            this.lcgTitle.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lcgTitle.Size = new System.Drawing.Size(595, 3);
            this.lcgTitle.Text = "Title";
            // 
            // lciTitle
            // 
            this.lciTitle.Control = this.scTitle;
            this.lciTitle.FillControlToClientArea = false;
            this.lciTitle.Location = new System.Drawing.Point(0, 0);
            this.lciTitle.MaxSize = new System.Drawing.Size(0, 150);
            this.lciTitle.MinSize = new System.Drawing.Size(24, 150);
            this.lciTitle.Name = "lciTitle";
            this.lciTitle.Padding = new DevExpress.XtraLayout.Utils.Padding(0, 0, 0, 0);
            this.lciTitle.Size = new System.Drawing.Size(589, 150);
            this.lciTitle.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.lciTitle.TextSize = new System.Drawing.Size(0, 0);
            this.lciTitle.TextVisible = false;
            this.lciTitle.TrimClientAreaToControl = false;
            // 
            // lciBody
            // 
            this.lciBody.Control = this.scBody;
            this.lciBody.Location = new System.Drawing.Point(0, 29);
            this.lciBody.Name = "lciBody";
            this.lciBody.Size = new System.Drawing.Size(595, 440);
            this.lciBody.TextSize = new System.Drawing.Size(0, 0);
            this.lciBody.TextVisible = false;
            // 
            // lcgTitleGroup
            // 
            this.lcgTitleGroup.CustomizationFormText = "lcgTitleGroup";
            this.lcgTitleGroup.GroupBordersVisible = false;
            this.lcgTitleGroup.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.layoutControlItem1,
            this.sliTitle});
            this.lcgTitleGroup.Location = new System.Drawing.Point(0, 0);
            this.lcgTitleGroup.Name = "lcgTitleGroup";
            this.lcgTitleGroup.Size = new System.Drawing.Size(595, 26);
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.sbTitleExpanded;
            this.layoutControlItem1.CustomizationFormText = "layoutControlItem1";
            this.layoutControlItem1.Location = new System.Drawing.Point(567, 0);
            this.layoutControlItem1.MaxSize = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.MinSize = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.Name = "layoutControlItem1";
            this.layoutControlItem1.Size = new System.Drawing.Size(28, 26);
            this.layoutControlItem1.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.layoutControlItem1.TextSize = new System.Drawing.Size(0, 0);
            this.layoutControlItem1.TextVisible = false;
            // 
            // sliTitle
            // 
            this.sliTitle.AllowHotTrack = false;
            this.sliTitle.CustomizationFormText = "General";
            this.sliTitle.Location = new System.Drawing.Point(0, 0);
            this.sliTitle.MaxSize = new System.Drawing.Size(0, 24);
            this.sliTitle.MinSize = new System.Drawing.Size(60, 24);
            this.sliTitle.Name = "sliTitle";
            this.sliTitle.Size = new System.Drawing.Size(567, 26);
            this.sliTitle.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            this.sliTitle.Text = "Title";
            this.sliTitle.TextSize = new System.Drawing.Size(20, 13);
            // 
            // barManager
            // 
            this.barManager.AllowCustomization = false;
            this.barManager.DockControls.Add(this.barDockControlTop);
            this.barManager.DockControls.Add(this.barDockControlBottom);
            this.barManager.DockControls.Add(this.barDockControlLeft);
            this.barManager.DockControls.Add(this.barDockControlRight);
            this.barManager.Form = this;
            this.barManager.Items.AddRange(new DevExpress.XtraBars.BarItem[] {
            this.bbiCopy,
            this.bbiPrint,
            this.bbiSavePicture});
            this.barManager.MaxItemId = 5;
            // 
            // pmMain
            // 
            this.pmMain.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.bbiCopy),
            new DevExpress.XtraBars.LinkPersistInfo(this.bbiPrint),
            new DevExpress.XtraBars.LinkPersistInfo(this.bbiSavePicture)});
            this.pmMain.Manager = this.barManager;
            this.pmMain.Name = "pmMain";
            this.pmMain.ShowCaption = true;
            // 
            // bbiCopy
            // 
            this.bbiCopy.Caption = "Copy";
            this.bbiCopy.Enabled = false;
            this.bbiCopy.Id = 0;
            this.bbiCopy.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("bbiCopy.ImageOptions.Image")));
            this.bbiCopy.ImageOptions.LargeImage = ((System.Drawing.Image)(resources.GetObject("bbiCopy.ImageOptions.LargeImage")));
            this.bbiCopy.Name = "bbiCopy";
            this.bbiCopy.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // bbiPrint
            // 
            this.bbiPrint.Caption = "Print";
            this.bbiPrint.Enabled = false;
            this.bbiPrint.Id = 1;
            this.bbiPrint.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("bbiPrint.ImageOptions.Image")));
            this.bbiPrint.ImageOptions.LargeImage = ((System.Drawing.Image)(resources.GetObject("bbiPrint.ImageOptions.LargeImage")));
            this.bbiPrint.Name = "bbiPrint";
            this.bbiPrint.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // bbiSavePicture
            // 
            this.bbiSavePicture.Caption = "Save picture";
            this.bbiSavePicture.Id = 2;
            this.bbiSavePicture.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("bbiSavePicture.ImageOptions.Image")));
            this.bbiSavePicture.ImageOptions.LargeImage = ((System.Drawing.Image)(resources.GetObject("bbiSavePicture.ImageOptions.LargeImage")));
            this.bbiSavePicture.Name = "bbiSavePicture";
            this.bbiSavePicture.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // barDockControlTop
            // 
            this.barDockControlTop.CausesValidation = false;
            this.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.barDockControlTop.Location = new System.Drawing.Point(0, 0);
            this.barDockControlTop.Manager = this.barManager;
            this.barDockControlTop.Size = new System.Drawing.Size(595, 0);
            // 
            // barDockControlBottom
            // 
            this.barDockControlBottom.CausesValidation = false;
            this.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.barDockControlBottom.Location = new System.Drawing.Point(0, 469);
            this.barDockControlBottom.Manager = this.barManager;
            this.barDockControlBottom.Size = new System.Drawing.Size(595, 0);
            // 
            // barDockControlLeft
            // 
            this.barDockControlLeft.CausesValidation = false;
            this.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.barDockControlLeft.Location = new System.Drawing.Point(0, 0);
            this.barDockControlLeft.Manager = this.barManager;
            this.barDockControlLeft.Size = new System.Drawing.Size(0, 469);
            // 
            // barDockControlRight
            // 
            this.barDockControlRight.CausesValidation = false;
            this.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right;
            this.barDockControlRight.Location = new System.Drawing.Point(595, 0);
            this.barDockControlRight.Manager = this.barManager;
            this.barDockControlRight.Size = new System.Drawing.Size(0, 469);
            // 
            // pmDocument
            // 
            this.pmDocument.Manager = this.barManager;
            this.pmDocument.Name = "pmDocument";
            // 
            // TitleContenHtmlViewerControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.layoutControl);
            this.Controls.Add(this.barDockControlLeft);
            this.Controls.Add(this.barDockControlRight);
            this.Controls.Add(this.barDockControlBottom);
            this.Controls.Add(this.barDockControlTop);
            this.Name = "TitleContenHtmlViewerControl";
            this.barManager.SetPopupContextMenu(this, this.pmMain);
            this.Size = new System.Drawing.Size(595, 469);
            ((System.ComponentModel.ISupportInitialize)(this.layoutControl)).EndInit();
            this.layoutControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.lcgRoot)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgTitle)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciTitle)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBody)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcgTitleGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutControlItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.sliTitle)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.barManager)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pmMain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pmDocument)).EndInit();
            this.scTitle.ResumeLayout(false);
            this.scBody.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
