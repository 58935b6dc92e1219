namespace Nortavex.Controls.Preview
{
	partial class PreviewControl
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.dockManager = new Nortavex.Controls.Docking.PrimeDockManager(this.components);
			((System.ComponentModel.ISupportInitialize)(this.dockManager)).BeginInit();
			this.SuspendLayout();
			// 
			// dockManager
			// 
			this.dockManager.DockingOptions.ShowCaptionImage = true;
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
            "DevExpress.XtraBars.TabFormControl"});
			// 
			// PreviewControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "PreviewControl";
			this.Size = new System.Drawing.Size(763, 511);
			((System.ComponentModel.ISupportInitialize)(this.dockManager)).EndInit();
			this.ResumeLayout(false);

		}

		private Nortavex.Controls.Docking.PrimeDockManager dockManager;
	}
}
