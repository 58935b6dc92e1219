namespace Nortavex.Controls.Preview
{
    partial class GaugePreviewControl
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

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.gaugeControl = new DevExpress.XtraGauges.Win.GaugeControl();
            this.SuspendLayout();
            // 
            // gaugeControl
            // 
            this.gaugeControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gaugeControl.Location = new System.Drawing.Point(0, 0);
            this.gaugeControl.Name = "gaugeControl";
            this.gaugeControl.Size = new System.Drawing.Size(676, 435);
            this.gaugeControl.TabIndex = 0;
            // 
            // GaugePreviewControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.gaugeControl);
            this.Name = "GaugePreviewControl";
            this.Size = new System.Drawing.Size(676, 435);
            this.ResumeLayout(false);
        }

        #endregion

        private DevExpress.XtraGauges.Win.GaugeControl gaugeControl;
    }
}
