// Stand-in for DevExpress.XtraScheduler.SchedulerControl (no registry serves DevExpress): a
// WinForms control that draws the day of Start from its storage: an all-day row, then time
// cells of DayView.TimeScale from TopRowTime, and each appointment of the day over the cells of
// its time. Each cell, header and appointment goes through the custom draw events first (and
// AppointmentViewInfoCustomizing for appointments). A click selects the appointment under the
// mouse; a right click raises PopupMenuShowing and shows the menu.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Drawing;

namespace DevExpress.XtraScheduler
{
    public class SchedulerControl : Control, ISupportInitialize
    {
        private const int HeaderHeight = 22;
        private const int RulerWidth = 48;
        private const int AllDayHeight = 24;

        private readonly List<AppointmentViewInfo> shownAppointments = new List<AppointmentViewInfo>();
        private SchedulerDataStorage storage;
        private DateTime start = DateTime.Today;

        public SchedulerControl()
        {
            DoubleBuffered = true;
            Views = new SchedulerViewRepository(this);
            DateNavigationBar.Panel.Controls.Add(new Button { Text = "<" });
            DateNavigationBar.Panel.Controls.Add(new Button { Text = ">" });
            DateNavigationBar.Panel.Controls.Add(new Button { Text = "Today" });
        }

        public SchedulerControl(SchedulerStorage storage)
            : this()
        {
            DataStorage = storage;
        }

        public event AppointmentViewInfoCustomizingEventHandler AppointmentViewInfoCustomizing;

        public event CustomDrawObjectEventHandler CustomDrawAppointment;

        public event CustomDrawObjectEventHandler CustomDrawTimeCell;

        public event CustomDrawObjectEventHandler CustomDrawDayHeader;

        public event PopupMenuShowingEventHandler PopupMenuShowing;

        public SchedulerDataStorage DataStorage
        {
            get => storage;
            set
            {
                if (storage != null)
                {
                    storage.AppointmentsChanged -= OnAppointmentsChanged;
                }

                storage = value;
                if (storage != null)
                {
                    storage.AppointmentsChanged += OnAppointmentsChanged;
                }

                Invalidate();
            }
        }

        /// <summary>The first day shown.</summary>
        public DateTime Start
        {
            get => start;
            set
            {
                start = value.Date;
                Invalidate();
            }
        }

        public SchedulerViewType ActiveViewType { get; set; } = SchedulerViewType.Day;

        public SchedulerViewRepository Views { get; }

        public DayView DayView => Views.DayView;

        public SchedulerOptionsView OptionsView { get; } = new SchedulerOptionsView();

        public SchedulerOptionsCustomization OptionsCustomization { get; } = new SchedulerOptionsCustomization();

        public SchedulerOptionsRangeControl OptionsRangeControl { get; } = new SchedulerOptionsRangeControl();

        public SchedulerOptionsBehavior OptionsBehavior { get; } = new SchedulerOptionsBehavior();

        public DateNavigationBar DateNavigationBar { get; } = new DateNavigationBar();

        public List<Appointment> SelectedAppointments { get; } = new List<Appointment>();

        /// <summary>The appointments of the shown day, ordered by start.</summary>
        public List<Appointment> GetVisibleAppointments()
        {
            return storage?.GetAppointments(new TimeInterval(start, TimeSpan.FromDays(1))) ?? new List<Appointment>();
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Invalidate();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            var hit = shownAppointments.LastOrDefault(a => a.Bounds.Contains(e.Location));
            SelectedAppointments.Clear();
            if (hit != null)
            {
                SelectedAppointments.Add(hit.Appointment);
            }

            Invalidate();
            if (e.Button == MouseButtons.Right)
            {
                var menu = new SchedulerPopupMenu();
                var args = new PopupMenuShowingEventArgs(menu, hit == null ? SchedulerMenuItemId.DefaultMenu : SchedulerMenuItemId.AppointmentMenu);
                PopupMenuShowing?.Invoke(this, args);
                if (menu.Items.Count > 0)
                {
                    menu.ToContextMenuStrip().Show(this, e.Location);
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            currentGraphics = g;
            g.Clear(BackColor);
            var day = new TimeInterval(start, TimeSpan.FromDays(1));
            var top = 0;
            if (DayView.ShowDayHeaders)
            {
                var header = new SchedulerHeader { Bounds = new Rectangle(RulerWidth, 0, Width - RulerWidth, HeaderHeight), Interval = day, Caption = start.ToLongDateString() };
                Draw(CustomDrawDayHeader, header, () => DrawHeader(g, header));
                top = HeaderHeight;
            }

            var allDay = new SchedulerViewCellBase { Bounds = new Rectangle(RulerWidth, top, Width - RulerWidth, AllDayHeight), Interval = day, HitTestType = SchedulerHitTest.AllDayArea };
            Draw(CustomDrawTimeCell, allDay, () => DrawCell(g, allDay));
            top += AllDayHeight;

            var scale = DayView.TimeScale <= TimeSpan.Zero ? TimeSpan.FromMinutes(30) : DayView.TimeScale;
            var rowHeight = Math.Max(DayView.RowHeight, Font.Height + 4);
            var rows = new List<SchedulerViewCellBase>();
            for (var time = start + DayView.TopRowTime; time < day.End && top < Height; time += scale, top += rowHeight)
            {
                var cell = new SchedulerViewCellBase { Bounds = new Rectangle(RulerWidth, top, Width - RulerWidth, rowHeight), Interval = new TimeInterval(time, scale) };
                rows.Add(cell);
                Draw(CustomDrawTimeCell, cell, () => DrawCell(g, cell));
                TextRenderer.DrawText(g, time.ToShortTimeString(), Font, new Rectangle(0, cell.Bounds.Top, RulerWidth - 2, rowHeight), ForeColor, TextFormatFlags.Right);
            }

            shownAppointments.Clear();
            foreach (var appointment in GetVisibleAppointments())
            {
                var bounds = appointment.AllDay || appointment.Duration >= TimeSpan.FromDays(1)
                    ? allDay.Bounds
                    : SpanOf(rows, appointment.Interval);
                if (bounds.IsEmpty)
                {
                    continue;
                }

                var view = appointment.AllDay ? (AppointmentViewInfo)new HorizontalAppointmentViewInfo(appointment) : new VerticalAppointmentViewInfo(appointment);
                view.Bounds = Rectangle.Inflate(bounds, -2, -1);
                view.Items.Add(new ViewInfoHorizontalTextItem { Text = appointment.Subject, Bounds = view.InnerBounds });
                AppointmentViewInfoCustomizing?.Invoke(this, new AppointmentViewInfoCustomizingEventArgs(view));
                shownAppointments.Add(view);
                Draw(CustomDrawAppointment, view, () => DrawAppointment(g, view));
            }
        }

        private static Rectangle SpanOf(List<SchedulerViewCellBase> rows, TimeInterval interval)
        {
            var cells = rows.Where(r => r.Interval.IntersectsWith(interval)).ToList();
            if (cells.Count == 0)
            {
                return Rectangle.Empty;
            }

            return Rectangle.FromLTRB(cells[0].Bounds.Left + 6, cells[0].Bounds.Top, cells[0].Bounds.Right, cells[cells.Count - 1].Bounds.Bottom);
        }

        private void Draw(CustomDrawObjectEventHandler handler, SchedulerViewInfoBase info, Action drawDefault)
        {
            var e = new CustomDrawObjectEventArgs(info, CreateGraphicsIfNeeded(), info.Bounds, drawDefault);
            handler?.Invoke(this, e);
            if (!e.Handled)
            {
                drawDefault();
            }
        }

        private Graphics currentGraphics;

        private Graphics CreateGraphicsIfNeeded()
        {
            return currentGraphics;
        }

        private void DrawHeader(Graphics g, SchedulerHeader header)
        {
            g.FillRectangle(SystemBrushes.Control, header.Bounds);
            TextRenderer.DrawText(g, header.Caption, Font, header.Bounds, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        private void DrawCell(Graphics g, SchedulerViewCellBase cell)
        {
            var back = cell.Appearance.BackColor.IsEmpty ? BackColor : cell.Appearance.BackColor;
            using (var brush = new SolidBrush(back))
            using (var pen = new Pen(cell.Appearance.BorderColor.IsEmpty ? SystemColors.ControlLight : cell.Appearance.BorderColor))
            {
                g.FillRectangle(brush, cell.Bounds);
                g.DrawRectangle(pen, cell.Bounds);
            }
        }

        private void DrawAppointment(Graphics g, AppointmentViewInfo view)
        {
            var selected = SelectedAppointments.Contains(view.Appointment);
            using (var brush = new SolidBrush(view.Appearance.BackColor.IsEmpty ? SystemColors.Info : view.Appearance.BackColor))
            using (var border = new Pen(selected ? SystemColors.Highlight : view.Appearance.BorderColor.IsEmpty ? SystemColors.ControlDark : view.Appearance.BorderColor, selected ? 2 : 1))
            using (var status = new SolidBrush(view.Status.Color.IsEmpty ? SystemColors.ControlDark : view.Status.Color))
            {
                g.FillRectangle(brush, view.Bounds);
                g.FillRectangle(status, new Rectangle(view.Bounds.Left, view.Bounds.Top, 4, view.Bounds.Height));
                g.DrawRectangle(border, view.Bounds);
            }

            foreach (var item in view.Items)
            {
                item.Draw(g);
            }
        }

        private void OnAppointmentsChanged(object sender, EventArgs e)
        {
            SelectedAppointments.RemoveAll(a => !storage.Appointments.Items.Contains(a));
            Invalidate();
        }
    }
}
