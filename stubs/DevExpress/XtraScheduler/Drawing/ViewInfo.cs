// Stand-in for DevExpress.XtraScheduler.Drawing (no registry serves DevExpress): what the
// scheduler draws (time cells, day headers, appointments and their text items), handed to the
// custom draw events before it is drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using DevExpress.Utils;

namespace DevExpress.XtraScheduler.Drawing
{
    public abstract class SchedulerViewInfoBase
    {
        public Rectangle Bounds { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public TimeInterval Interval { get; set; }
    }

    public class SchedulerViewCellBase : SchedulerViewInfoBase
    {
        public AppearanceObject SelectionAppearance { get; } = new AppearanceObject();

        public SchedulerHitTest HitTestType { get; set; } = SchedulerHitTest.Cell;

        public bool Selected { get; set; }
    }

    public class SchedulerHeader : SchedulerViewInfoBase
    {
        public string Caption { get; set; }
    }

    public interface IAppointmentView
    {
        Appointment Appointment { get; }
    }

    public class AppointmentViewInfo : SchedulerViewInfoBase, IAppointmentView
    {
        public AppointmentViewInfo(Appointment appointment)
        {
            Appointment = appointment;
            Interval = appointment.Interval;
        }

        public Appointment Appointment { get; }

        /// <summary>The bounds inside the border, where the items are drawn.</summary>
        public Rectangle InnerBounds => Rectangle.Inflate(Bounds, -2, -2);

        public ViewInfoItemCollection Items { get; } = new ViewInfoItemCollection();

        public AppointmentStatusViewInfo Status { get; } = new AppointmentStatusViewInfo();
    }

    public class VerticalAppointmentViewInfo : AppointmentViewInfo
    {
        public VerticalAppointmentViewInfo(Appointment appointment)
            : base(appointment)
        {
        }
    }

    public class HorizontalAppointmentViewInfo : AppointmentViewInfo
    {
        public HorizontalAppointmentViewInfo(Appointment appointment)
            : base(appointment)
        {
        }
    }

    public class AppointmentStatusViewInfo
    {
        public Color Color { get; set; }
    }

    public abstract class ViewInfoItem
    {
        public Rectangle Bounds { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public abstract void Draw(Graphics graphics);
    }

    public class ViewInfoTextItem : ViewInfoItem
    {
        public string Text { get; set; }

        public override void Draw(Graphics graphics)
        {
            var color = Appearance.ForeColor.IsEmpty ? SystemColors.WindowText : Appearance.ForeColor;
            System.Windows.Forms.TextRenderer.DrawText(graphics, Text, SystemFonts.DefaultFont, Bounds, color,
                System.Windows.Forms.TextFormatFlags.EndEllipsis | System.Windows.Forms.TextFormatFlags.WordBreak);
        }
    }

    public class ViewInfoHorizontalTextItem : ViewInfoTextItem
    {
    }

    public class ViewInfoItemCollection : List<ViewInfoItem>
    {
    }

    public delegate void CustomDrawObjectEventHandler(object sender, CustomDrawObjectEventArgs e);

    /// <summary>One element about to be drawn; Handled skips the default drawing.</summary>
    public class CustomDrawObjectEventArgs : EventArgs
    {
        private readonly Action drawDefault;

        public CustomDrawObjectEventArgs(object objectInfo, Graphics graphics, Rectangle bounds, Action drawDefault)
        {
            ObjectInfo = objectInfo;
            Graphics = graphics;
            Bounds = bounds;
            this.drawDefault = drawDefault;
        }

        public object ObjectInfo { get; }

        public Graphics Graphics { get; }

        public Rectangle Bounds { get; }

        public bool Handled { get; set; }

        public void DrawDefault()
        {
            drawDefault();
        }
    }
}
