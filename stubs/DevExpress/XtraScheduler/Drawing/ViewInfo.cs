// Stand-in for DevExpress.XtraScheduler.Drawing (no registry serves DevExpress): the layout of a
// scheduler view (day columns and time rows, month cells, timeline rows) and what is drawn (time
// cells, headers, appointments and their text and image items), handed to the custom draw events
// before it is drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;

namespace DevExpress.XtraScheduler.Drawing
{
    /// <summary>One drawn element: its bounds, appearance and time.</summary>
    public abstract class SchedulerObjectInfo
    {
        public Rectangle Bounds { get; set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public TimeInterval Interval { get; set; }

        public Resource Resource { get; set; }
    }

    public class SchedulerViewCellBase : SchedulerObjectInfo
    {
        public AppearanceObject SelectionAppearance { get; } = new AppearanceObject();

        public SchedulerHitTest HitTestType { get; set; } = SchedulerHitTest.Cell;

        public bool Selected { get; set; }
    }

    /// <summary>A cell of a day or week column.</summary>
    public class TimeCell : SchedulerViewCellBase
    {
    }

    /// <summary>A day cell of the month view.</summary>
    public class MonthSingleWeekCell : SchedulerViewCellBase
    {
        public DateTime Date => Interval.Start.Date;
    }

    public class SchedulerHeader : SchedulerObjectInfo
    {
        public string Caption { get; set; }

        public AppearanceObject CaptionAppearance => Appearance;

        /// <summary>Where the caption is written.</summary>
        public Rectangle TextBounds => Rectangle.Inflate(Bounds, -2, -2);

        /// <summary>Draws in the header.</summary>
        public SchedulerPaintHelper Paint { get; } = new SchedulerPaintHelper();
    }

    /// <summary>Fills, frames and writes in scheduler elements.</summary>
    public class SchedulerPaintHelper
    {
        public void FillRectangle(Graphics graphics, Color color, Rectangle bounds)
        {
            using (var brush = new SolidBrush(color))
            {
                graphics.FillRectangle(brush, bounds);
            }
        }

        public void DrawRectangle(Graphics graphics, Brush brush, Rectangle bounds)
        {
            using (var pen = new Pen(brush))
            {
                graphics.DrawRectangle(pen, bounds);
            }
        }

        public void DrawString(GraphicsCache cache, string text, Font font, Color color, Rectangle bounds, StringFormat format)
        {
            using (var brush = new SolidBrush(color))
            {
                cache.Graphics.DrawString(text, font ?? SystemFonts.DefaultFont, brush, bounds, format);
            }
        }
    }

    /// <summary>A one-line header of a timeline's time scale.</summary>
    public class SchedulerNoWrappedHeader : SchedulerHeader
    {
    }

    /// <summary>The layout of the active view: its cell containers, rows and cells.</summary>
    public class SchedulerViewInfoBase
    {
        public List<SchedulerViewCellContainer> CellContainers { get; } = new List<SchedulerViewCellContainer>();

        public List<SchedulerViewCellBase> Cells { get; } = new List<SchedulerViewCellBase>();

        public List<AppointmentViewInfo> AppointmentViewInfos { get; } = new List<AppointmentViewInfo>();
    }

    public class DayViewInfo : SchedulerViewInfoBase
    {
        /// <summary>The time rows (one each time scale step of the shown day part).</summary>
        public List<DayViewRow> Rows { get; } = new List<DayViewRow>();
    }

    public class SchedulerViewCellContainer : SchedulerObjectInfo
    {
    }

    public class DayViewColumn : SchedulerViewCellContainer
    {
    }

    public class DayViewRow
    {
        public Rectangle Bounds { get; set; }

        public TimeOfDayInterval Interval { get; set; }
    }

    public interface IAppointmentView
    {
        Appointment Appointment { get; }
    }

    public class AppointmentViewInfo : SchedulerObjectInfo, IAppointmentView
    {
        public AppointmentViewInfo(Appointment appointment)
        {
            Appointment = appointment;
            Interval = appointment.Interval;
        }

        public Appointment Appointment { get; }

        public bool Selected { get; set; }

        /// <summary>The bounds inside the border, where the items are drawn.</summary>
        public Rectangle InnerBounds => Rectangle.Inflate(Bounds, -2, -2);

        public Rectangle TopBorderBounds => new Rectangle(Bounds.Left, Bounds.Top, Bounds.Width, 1);

        public Rectangle BottomBorderBounds => new Rectangle(Bounds.Left, Bounds.Bottom - 1, Bounds.Width, 1);

        public Rectangle LeftBorderBounds => new Rectangle(Bounds.Left, Bounds.Top, 1, Bounds.Height);

        public Rectangle RightBorderBounds => new Rectangle(Bounds.Right - 1, Bounds.Top, 1, Bounds.Height);

        public ViewInfoItemCollection Items { get; } = new ViewInfoItemCollection();

        public AppointmentStatusViewInfo Status { get; } = new AppointmentStatusViewInfo();

        /// <summary>The cache of the drawing under way.</summary>
        public GraphicsCache Cache { get; internal set; }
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

        public AppointmentViewInfoOptions Options { get; } = new AppointmentViewInfoOptions();

        /// <summary>The colour of the done part.</summary>
        internal Color PercentCompleteColor { get; set; } = SystemColors.Highlight;

        /// <summary>The done part of a Gantt bar.</summary>
        internal Rectangle PercentCompleteBounds => new Rectangle(InnerBounds.X, InnerBounds.Y, InnerBounds.Width * Math.Max(0, Math.Min(100, Appointment.PercentComplete)) / 100, InnerBounds.Height);
    }

    public class AppointmentViewInfoOptions
    {
        public PercentCompleteDisplayType PercentCompleteDisplayType { get; set; } = PercentCompleteDisplayType.Bar;
    }

    public enum PercentCompleteDisplayType
    {
        None,
        Bar,
        Value,
        BarAndValue,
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
            TextRenderer.DrawText(graphics, Text, SystemFonts.DefaultFont, Bounds, color, TextFormatFlags.EndEllipsis | TextFormatFlags.WordBreak);
        }

        /// <summary>The size the text needs inside the bounds.</summary>
        internal Size CalcContentSize(GraphicsCache cache, Rectangle bounds)
        {
            var size = TextRenderer.MeasureText(Text ?? string.Empty, SystemFonts.DefaultFont, bounds.Size, TextFormatFlags.WordBreak);
            return new Size(Math.Min(size.Width, bounds.Width), Math.Min(size.Height, bounds.Height));
        }
    }

    public class ViewInfoHorizontalTextItem : ViewInfoTextItem
    {
    }

    public class ViewInfoImageItem : ViewInfoItem
    {
        public ViewInfoImageItem(AppointmentImageInfo imageInfo)
        {
            ImageInfo = imageInfo;
        }

        public AppointmentImageInfo ImageInfo { get; }

        public override void Draw(Graphics graphics)
        {
            if (ImageInfo.Image != null)
            {
                graphics.DrawImage(ImageInfo.Image, Bounds);
            }
        }
    }

    public class ViewInfoItemCollection : List<ViewInfoItem>
    {
    }

    public delegate void CustomDrawObjectEventHandler(object sender, CustomDrawObjectEventArgs e);

    /// <summary>One element about to be drawn; Handled skips the default drawing.</summary>
    public class CustomDrawObjectEventArgs : EventArgs
    {
        private readonly Action drawDefault;

        public CustomDrawObjectEventArgs(object objectInfo, GraphicsCache cache, Rectangle bounds, Action drawDefault)
        {
            ObjectInfo = objectInfo;
            Cache = cache;
            Bounds = bounds;
            this.drawDefault = drawDefault;
        }

        public object ObjectInfo { get; }

        public GraphicsCache Cache { get; }

        public Graphics Graphics => Cache.Graphics;

        public Rectangle Bounds { get; }

        public bool Handled { get; set; }

        public void DrawDefault()
        {
            drawDefault();
        }
    }

    /// <summary>Draws the date navigator's days.</summary>
    public class DateNavigatorObjectPainter
    {
    }
}
