/*
 * Wraps a circular gauge as a float view. Init creates the gauge with its default elements, sets
 * the first scale's range and starts the value at the minimum. Model then reads or moves that
 * scale's value.
 */
using DevExpress.XtraGauges.Core.Base;
using DevExpress.XtraGauges.Core.Model;
using DevExpress.XtraGauges.Win;
using DevExpress.XtraGauges.Win.Gauges.Circular;
using System.Linq;
using System.Windows.Forms;

namespace Nortavex.Controls.Preview
{
    public partial class GaugePreviewControl : UserControl, IViewControl<float>
    {
        CircularGauge gauge;
        
        /// <summary>
        /// The gauge is null until Init runs, so reading or setting Model before Init throws a
        /// NullReferenceException.
        /// </summary>
        public float Model
        {
            get => gauge.Scales.First().Value;
            set => gauge.Scales.First().Value = value;
        }

        public Control Control => this;

        public GaugePreviewControl()
        {
            InitializeComponent();
        }

        public void Init(float minValue, float maxValue)
        {
            gauge = gaugeControl.AddCircularGauge();
            gauge.AddDefaultElements();
            var scale = gauge.Scales.First();
            scale.MinValue = minValue;
            scale.Value = minValue;
            scale.MaxValue = maxValue;
        }
    }
}
