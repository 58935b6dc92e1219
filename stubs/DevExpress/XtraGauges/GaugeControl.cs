// Stand-in for DevExpress.XtraGauges (no registry serves DevExpress): a WinForms control that
// paints its circular gauges: each scale as a 240 degree arc from MinValue to MaxValue with its
// value filled in and written below, and a needle with AddDefaultElements.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DevExpress.XtraGauges.Core.Base;
using DevExpress.XtraGauges.Core.Model;
using DevExpress.XtraGauges.Win.Gauges.Circular;

namespace DevExpress.XtraGauges.Core.Base
{
    public interface IGauge
    {
        void Draw(Graphics graphics, Rectangle bounds, Font font);
    }
}

namespace DevExpress.XtraGauges.Core.Model
{
    /// <summary>A scale of a gauge; a change of its value repaints the gauge.</summary>
    public class ArcScale
    {
        private float value;

        internal event EventHandler Changed;

        public float MinValue { get; set; }

        public float MaxValue { get; set; } = 100;

        public float Value
        {
            get => value;
            set
            {
                this.value = value;
                Changed?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>The share of the range the value reaches, kept between 0 and 1.</summary>
        internal float Percent => MaxValue <= MinValue ? 0 : Math.Max(0, Math.Min(1, (Value - MinValue) / (MaxValue - MinValue)));
    }
}

namespace DevExpress.XtraGauges.Win.Gauges.Circular
{
    public class CircularGauge : IGauge
    {
        private const float StartAngle = 150;
        private const float SweepAngle = 240;

        internal CircularGauge(Control owner)
        {
            var scale = new ArcScale();
            scale.Changed += (s, e) => owner.Invalidate();
            Scales.Add(scale);
        }

        public List<ArcScale> Scales { get; } = new List<ArcScale>();

        internal bool HasNeedle { get; private set; }

        /// <summary>Adds the needle to the gauge.</summary>
        public void AddDefaultElements()
        {
            // Here this only turns on the needle, over the scale the gauge got when it was made;
            // in DevExpress this call adds the default elements, a scale and a needle among them.
            HasNeedle = true;
        }

        /// <summary>
        /// Paints a flat arc, needle and value text in fixed colours; DevExpress paints a gauge
        /// from its own elements and style.
        /// </summary>
        public void Draw(Graphics graphics, Rectangle bounds, Font font)
        {
            var size = Math.Min(bounds.Width, bounds.Height) - 20;
            if (size <= 0)
            {
                return;
            }

            var arc = new Rectangle(bounds.X + (bounds.Width - size) / 2, bounds.Y + (bounds.Height - size) / 2, size, size);
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            foreach (var scale in Scales)
            {
                using (var back = new Pen(Color.Gainsboro, 12))
                using (var fill = new Pen(Color.SteelBlue, 12))
                {
                    graphics.DrawArc(back, arc, StartAngle, SweepAngle);
                    graphics.DrawArc(fill, arc, StartAngle, SweepAngle * scale.Percent);
                }

                if (HasNeedle)
                {
                    var angle = (StartAngle + SweepAngle * scale.Percent) * Math.PI / 180;
                    var centre = new PointF(arc.X + size / 2f, arc.Y + size / 2f);
                    var tip = new PointF(centre.X + (float)Math.Cos(angle) * size * 0.4f, centre.Y + (float)Math.Sin(angle) * size * 0.4f);
                    using (var needle = new Pen(Color.DimGray, 3))
                    {
                        graphics.DrawLine(needle, centre, tip);
                    }
                }

                TextRenderer.DrawText(graphics, scale.Value.ToString("0.##"), font, new Rectangle(arc.X, arc.Bottom - size / 4, size, size / 4), Color.Black, TextFormatFlags.HorizontalCenter);
            }
        }
    }
}

namespace DevExpress.XtraGauges.Win
{
    public class GaugeControl : Control
    {
        public GaugeControl()
        {
            DoubleBuffered = true;
        }

        public List<IGauge> Gauges { get; } = new List<IGauge>();

        public CircularGauge AddCircularGauge()
        {
            var gauge = new CircularGauge(this);
            Gauges.Add(gauge);
            Invalidate();
            return gauge;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Gauges.Count == 0)
            {
                return;
            }

            var width = ClientSize.Width / Gauges.Count;
            for (var i = 0; i < Gauges.Count; i++)
            {
                Gauges[i].Draw(e.Graphics, new Rectangle(i * width, 0, width, ClientSize.Height), Font);
            }
        }
    }
}
