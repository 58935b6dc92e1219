namespace Nortavex.Controls.Preview
{
	partial class ChartPreviewControl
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
			innerControl = new DevExpress.XtraCharts.ChartControl();
			((System.ComponentModel.ISupportInitialize)innerControl).BeginInit();
			this.SuspendLayout();
			innerControl.Dock = System.Windows.Forms.DockStyle.Fill;
			innerControl.Legend.Name = "Default Legend";
			innerControl.Location = new System.Drawing.Point(0, 0);
			innerControl.Name = "innerControl";
			innerControl.SeriesSerializable = new DevExpress.XtraCharts.Series[0];
			innerControl.Size = new System.Drawing.Size(627, 483);
			innerControl.TabIndex = 0;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(innerControl);
			this.Name = "ChartPreviewControl";
			this.Size = new System.Drawing.Size(627, 483);
			((System.ComponentModel.ISupportInitialize)innerControl).EndInit();
			this.ResumeLayout(false);
		}

		private DevExpress.XtraCharts.ChartControl innerControl;
	}
}
