// Stand-in for DevExpress.XtraScheduler.SchedulerControl (no registry serves DevExpress): a
// WinForms control that lays out and draws its storage's appointments in the active view: day
// and work week (a column a day: all-day row, then time cells of the view's time scale from its
// first row time), month (a cell a day, six weeks) and timeline/Gantt (a row a resource, a column
// a step of the finest time scale; the Gantt view joins dependent appointments by arrows). Each cell, header and appointment goes through the custom draw events first (and
// AppointmentViewInfoCustomizing and InitAppointmentImages for appointments). A click selects
// the appointment (or the cell's interval) under the mouse; dragging an appointment moves it,
// dragging its bottom or right edge resizes it (AppointmentDrag/AppointmentDrop,
// AppointmentResizing/AppointmentResized, each may refuse); Delete deletes the selected
// appointment through the storage; a right click raises PopupMenuShowing and shows the menu.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils.Drawing;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Printing.Native;
using DevExpress.XtraScheduler.Services;

namespace DevExpress.XtraScheduler
{
    public class SchedulerControl : Control, ISupportInitialize, IServiceProvider
    {
        private const int HeaderHeight = 22;
        private const int RulerWidth = 48;
        private const int AllDayHeight = 24;
        private const int ResourceWidth = 120;
        private const int EdgeWidth = 4;

        private readonly ServiceContainer services = new ServiceContainer();
        private readonly SchedulerStateService state = new SchedulerStateService();
        private SchedulerDataStorage storage;
        private DateTime start = DateTime.Today;
        private SchedulerViewType activeViewType = SchedulerViewType.Day;
        private int updateLevel;
        private DragState drag;

        private AppointmentViewInfo hinted;

        public SchedulerControl()
        {
            DoubleBuffered = true;
            Views = new SchedulerViewRepository(this);
            // These three buttons get no Click handler, so in this stub they never change the
            // shown dates; in DevExpress the date navigation bar's buttons move back, forward and
            // to today.
            DateNavigationBar.Panel.Controls.Add(new Button { Text = "<" });
            DateNavigationBar.Panel.Controls.Add(new Button { Text = ">" });
            DateNavigationBar.Panel.Controls.Add(new Button { Text = "Today" });
            Services = new SchedulerServices(state);
            services.AddService(typeof(ITimeRulerFormatStringService), new TimeRulerFormatStringService());
            SelectedInterval = new TimeInterval(start, TimeSpan.FromMinutes(30));
        }

        public SchedulerControl(SchedulerDataStorage storage)
            : this()
        {
            DataStorage = storage;
        }

        public event AppointmentViewInfoCustomizingEventHandler AppointmentViewInfoCustomizing;

        public event AppointmentImagesEventHandler InitAppointmentImages;

        public event CustomDrawObjectEventHandler CustomDrawAppointment;

        public event CustomDrawObjectEventHandler CustomDrawAppointmentBackground;

        public event CustomDrawObjectEventHandler CustomDrawTimeCell;

        public event CustomDrawObjectEventHandler CustomDrawDayHeader;

        public event PopupMenuShowingEventHandler PopupMenuShowing;

        public event EventHandler VisibleIntervalChanged;

        public event EventHandler SelectionChanged;

        public event AppointmentOperationEventHandler AllowAppointmentDrag;

        public event AppointmentOperationEventHandler AllowAppointmentResize;

        public event AppointmentOperationEventHandler AllowAppointmentDelete;

        /// <summary>Asked when a dragged appointment would move to another resource.</summary>
        public event AppointmentOperationEventHandler AllowAppointmentDragBetweenResources;

        public event AppointmentDragEventHandler AppointmentDrag;

        public event AppointmentDragEventHandler AppointmentDrop;

        public event AppointmentResizeEventHandler AppointmentResizing;

        public event AppointmentResizeEventHandler AppointmentResized;

        /// <summary>
        /// This stub never raises this event, unlike DevExpress, which raises it when the user
        /// clicks a cell's more button for appointments that do not fit.
        /// </summary>
        public event MoreButtonClickedEventHandler MoreButtonClicked;

        /// <summary>
        /// This stub shows no appointment flyout, so it never raises this event; DevExpress raises
        /// it before showing the flyout for the appointment under the mouse.
        /// </summary>
        public event AppointmentFlyoutShowingEventHandler AppointmentFlyoutShowing;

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

        public SchedulerStorage Storage
        {
            get => storage as SchedulerStorage;
            set => DataStorage = value;
        }

        /// <summary>The first day shown.</summary>
        public DateTime Start
        {
            get => start;
            set
            {
                var day = ActiveView.AlignStart(value.Date);
                if (day == start)
                {
                    return;
                }

                start = day;
                Invalidate();
                VisibleIntervalChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public SchedulerViewType ActiveViewType
        {
            get => activeViewType;
            set
            {
                if (activeViewType == value)
                {
                    return;
                }

                activeViewType = value;
                start = ActiveView.AlignStart(SelectedInterval.Start.Date);
                Invalidate();
                VisibleIntervalChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public SchedulerViewBase ActiveView => Views.Get(activeViewType);

        public SchedulerViewRepository Views { get; }

        public DayView DayView => Views.DayView;

        public WorkWeekView WorkWeekView => Views.WorkWeekView;

        public TimelineView TimelineView => Views.TimelineView;

        public GanttView GanttView => Views.GanttView;

        public SchedulerGroupType GroupType { get; set; }

        public DragDropMode DragDropMode { get; set; }

        public SchedulerAppearance Appearance { get; } = new SchedulerAppearance();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public DevExpress.Utils.ToolTipController ToolTipController { get; set; }

        public SchedulerOptionsView OptionsView { get; } = new SchedulerOptionsView();

        public SchedulerOptionsCustomization OptionsCustomization { get; } = new SchedulerOptionsCustomization();

        public SchedulerOptionsRangeControl OptionsRangeControl { get; } = new SchedulerOptionsRangeControl();

        public SchedulerOptionsBehavior OptionsBehavior { get; } = new SchedulerOptionsBehavior();

        public SchedulerOptionsFlyout OptionsFlyout { get; } = new SchedulerOptionsFlyout();

        public SchedulerOptionsDragDrop OptionsDragDrop { get; } = new SchedulerOptionsDragDrop();

        public DateNavigationBar DateNavigationBar { get; } = new DateNavigationBar();

        public ResourceNavigator ResourceNavigator { get; } = new ResourceNavigator();

        public List<SchedulerColorSchema> ResourceColorSchemas { get; } = new List<SchedulerColorSchema>();

        public DateTimeScrollBar DateTimeScrollBar { get; } = new DateTimeScrollBar();

        public SchedulerServices Services { get; }

        public DevExpress.XtraScheduler.Printing.SchedulerPrintStyleCollection PrintStyles { get; } = new DevExpress.XtraScheduler.Printing.SchedulerPrintStyleCollection();

        public List<Appointment> SelectedAppointments { get; } = new List<Appointment>();

        /// <summary>The time the user picked (a cell, or the selected appointment's time).</summary>
        public TimeInterval SelectedInterval { get; private set; }

        public Resource SelectedResource { get; private set; }

        public void GoToDate(DateTime date)
        {
            SelectInterval(new TimeInterval(date.Date, TimeSpan.FromDays(1)));
        }

        /// <summary>Shows the interval's first day and selects the interval.</summary>
        internal void SelectInterval(TimeInterval interval)
        {
            Start = interval.Start;
            SelectedInterval = interval;
            SelectionChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The appointments in the visible interval, ordered by start.</summary>
        public List<Appointment> GetVisibleAppointments()
        {
            var visible = ActiveView.GetVisibleIntervals();
            return storage?.GetAppointments(new TimeInterval(visible.Start, visible.End)) ?? new List<Appointment>();
        }

        public object GetService(Type serviceType)
        {
            return services.GetService(serviceType);
        }

        public void AddService(Type serviceType, object service)
        {
            services.AddService(serviceType, service);
        }

        public void RemoveService(Type serviceType)
        {
            services.RemoveService(serviceType);
        }

        internal void SetModalFormOpened(bool opened)
        {
            state.IsModalFormOpened = opened;
        }

        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0)
            {
                Invalidate();
            }
        }

        public void BeginInit()
        {
            BeginUpdate();
        }

        public void EndInit()
        {
            EndUpdate();
        }

        /// <summary>Shows the printed calendar in a preview form.</summary>
        public void ShowPrintPreview()
        {
            using (var form = ShowPrintPreviewCore(new SchedulerPrinter(this)))
            {
            }
        }

        protected virtual Form ShowPrintPreviewCore(SchedulerPrinter printer)
        {
            var form = new DevExpress.XtraPrinting.Preview.PrintPreviewFormEx(printer.CreateDocument());
            form.ShowDialog(FindForm());
            return form;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Delete && storage != null && OptionsCustomization.AllowAppointmentDelete != UsedAppointmentType.None)
            {
                foreach (var appointment in SelectedAppointments.ToList())
                {
                    var allow = new AppointmentOperationEventArgs(appointment);
                    AllowAppointmentDelete?.Invoke(this, allow);
                    if (allow.Allow && storage.DeleteAppointment(appointment))
                    {
                        SelectedAppointments.Remove(appointment);
                    }
                }
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            var info = ActiveView.ViewInfo;
            var hit = info.AppointmentViewInfos.LastOrDefault(a => a.Bounds.Contains(e.Location));
            var cell = info.Cells.FirstOrDefault(c => c.Bounds.Contains(e.Location));
            // Each click replaces the selection with at most one appointment; DevExpress also lets
            // Ctrl+click add appointments to the selection.
            SelectedAppointments.Clear();
            if (hit != null)
            {
                SelectedAppointments.Add(hit.Appointment);
                SelectedInterval = hit.Appointment.Interval;
                SelectedResource = cell?.Resource ?? SelectedResource;
                if (e.Button == MouseButtons.Left)
                {
                    drag = new DragState(hit, e.Location, IsResizeEdge(hit, e.Location));
                }
            }
            else if (cell != null)
            {
                SelectedInterval = cell.Interval;
                SelectedResource = cell.Resource;
            }

            SelectionChanged?.Invoke(this, EventArgs.Empty);
            Invalidate();
            if (e.Button == MouseButtons.Right)
            {
                var menuId = hit != null ? SchedulerMenuItemId.AppointmentMenu
                    : e.X < RulerWidth && (activeViewType == SchedulerViewType.Day || activeViewType == SchedulerViewType.WorkWeek) ? SchedulerMenuItemId.RulerMenu
                    : SchedulerMenuItemId.DefaultMenu;
                var menu = CreateMenu(menuId, hit?.Appointment);
                state.IsPopupMenuOpened = true;
                PopupMenuShowing?.Invoke(this, new PopupMenuShowingEventArgs(menu));
                menu.RaiseUpdate();
                if (menu.Items.Count > 0)
                {
                    var strip = menu.ToContextMenuStrip();
                    strip.Closed += (s, a) => state.IsPopupMenuOpened = false;
                    strip.Show(this, e.Location);
                }
                else
                {
                    state.IsPopupMenuOpened = false;
                }
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (drag == null)
            {
                var over = ActiveView.ViewInfo.AppointmentViewInfos.LastOrDefault(a => a.Bounds.Contains(e.Location));
                Cursor = over != null && IsResizeEdge(over, e.Location) ? (ActiveView.IsHorizontal ? Cursors.SizeWE : Cursors.SizeNS) : Cursors.Default;
                if (over != hinted && ToolTipController != null && OptionsView.ToolTipVisibility != ToolTipVisibility.Never)
                {
                    // The appointment under the mouse is offered to the tool tip controller, which shows its subject.
                    hinted = over;
                    ToolTipController.ShowHint(new DevExpress.Utils.ToolTipControllerShowEventArgs(over, over?.Appointment.Subject), this, new Point(e.X, e.Y + 20));
                }

                return;
            }

            if (!drag.Started && Math.Abs(e.X - drag.Origin.X) + Math.Abs(e.Y - drag.Origin.Y) < SystemInformation.DragSize.Width)
            {
                return;
            }

            if (!drag.Started && !BeginDrag())
            {
                drag = null;
                return;
            }

            var cell = ActiveView.ViewInfo.Cells.FirstOrDefault(c => c.Bounds.Contains(e.Location));
            if (cell == null)
            {
                return;
            }

            var source = drag.View.Appointment;
            var edited = drag.Edited;
            if (drag.Resize)
            {
                edited.End = cell.Interval.End > source.Start ? cell.Interval.End : source.Start + ActiveView.Step;
                var args = new AppointmentResizeEventArgs(source, edited, ResizedSide.AtEndTime);
                AppointmentResizing?.Invoke(this, args);
            }
            else
            {
                var duration = source.Duration;
                edited.Start = cell.Interval.Start;
                edited.End = edited.Start + duration;
                edited.ResourceId = cell.Resource?.Id ?? source.ResourceId;
                if (!Equals(edited.ResourceId, source.ResourceId))
                {
                    var between = new AppointmentOperationEventArgs(source) { Allow = OptionsCustomization.AllowAppointmentDragBetweenResources != UsedAppointmentType.None };
                    AllowAppointmentDragBetweenResources?.Invoke(this, between);
                    if (!between.Allow)
                    {
                        edited.ResourceId = source.ResourceId;
                    }
                }

                AppointmentDrag?.Invoke(this, new AppointmentDragEventArgs(source, edited, cell.Resource));
            }

            drag.View.Bounds = Rectangle.Empty;
            Invalidate();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (drag == null || !drag.Started)
            {
                drag = null;
                return;
            }

            var source = drag.View.Appointment;
            var edited = drag.Edited;
            var cell = ActiveView.ViewInfo.Cells.FirstOrDefault(c => c.Bounds.Contains(e.Location));
            bool allow;
            if (drag.Resize)
            {
                var args = new AppointmentResizeEventArgs(source, edited, ResizedSide.AtEndTime);
                AppointmentResized?.Invoke(this, args);
                allow = args.Allow;
            }
            else
            {
                var args = new AppointmentDragEventArgs(source, edited, cell?.Resource);
                AppointmentDrop?.Invoke(this, args);
                allow = args.Allow;
            }

            if (allow)
            {
                source.Start = edited.Start;
                source.End = edited.End;
                source.ResourceId = edited.ResourceId;
                source.AllDay = edited.AllDay;
            }

            drag = null;
            state.AreAppointmentsDragged = false;
            state.IsAppointmentResized = false;
            Invalidate();
        }

        /// <summary>
        /// A double-click does nothing in this stub, unlike DevExpress, which opens the appointment
        /// edit form for the appointment or cell clicked.
        /// </summary>
        protected override void OnDoubleClick(EventArgs e)
        {
            base.OnDoubleClick(e);
            if (activeViewType == SchedulerViewType.Month && SelectedAppointments.Count == 0)
            {
                return;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var cache = new GraphicsCache(e.Graphics);
            e.Graphics.Clear(BackColor);
            var layout = ActiveView.CreateLayout(ClientRectangle, Font.Height + 6);
            ActiveView.ViewInfo = layout.ViewInfo;
            foreach (var header in layout.Headers)
            {
                Draw(CustomDrawDayHeader, cache, header, () => DrawHeader(e.Graphics, header));
            }

            foreach (var header in layout.ResourceHeaders)
            {
                DrawHeader(e.Graphics, header);
            }

            foreach (var cell in layout.ViewInfo.Cells)
            {
                cell.Selected = SelectedAppointments.Count == 0 && SelectedInterval != null && SelectedInterval.Contains(cell.Interval) && Equals(cell.Resource, SelectedResource);
                Draw(CustomDrawTimeCell, cache, cell, () => DrawCell(e.Graphics, cell));
            }

            if (layout.ViewInfo is DayViewInfo dayInfo)
            {
                foreach (var row in dayInfo.Rows.Where(r => r.Bounds.X == layout.FirstColumnLeft))
                {
                    TextRenderer.DrawText(e.Graphics, DateTime.Today.Add(row.Interval.Start).ToString("HH:mm"), Font, new Rectangle(0, row.Bounds.Top, RulerWidth - 2, row.Bounds.Height), ForeColor, TextFormatFlags.Right);
                }
            }

            foreach (var appointment in GetVisibleAppointments())
            {
                var shown = drag != null && drag.Started && drag.View.Appointment == appointment ? drag.Edited : appointment;
                var view = layout.CreateAppointmentView(shown, storage);
                if (view == null)
                {
                    continue;
                }

                view = Rebind(view, appointment);
                view.Cache = cache;
                view.Selected = SelectedAppointments.Contains(appointment);
                view.Items.Add(new ViewInfoHorizontalTextItem { Text = appointment.Subject, Bounds = view.InnerBounds });
                AppointmentViewInfoCustomizing?.Invoke(this, new AppointmentViewInfoCustomizingEventArgs(view));
                var images = new AppointmentImagesEventArgs(view);
                InitAppointmentImages?.Invoke(this, images);
                var x = view.InnerBounds.Left;
                foreach (var image in images.ImageInfoList)
                {
                    view.Items.Add(new ViewInfoImageItem(image) { Bounds = new Rectangle(x, view.InnerBounds.Top, 12, 12) });
                    x += 17;
                }

                layout.ViewInfo.AppointmentViewInfos.Add(view);
                Draw(CustomDrawAppointmentBackground, cache, view, () => DrawAppointmentBackground(e.Graphics, view));
                Draw(CustomDrawAppointment, cache, view, () => DrawAppointmentItems(e.Graphics, view));
            }

            if (ActiveView is GanttView && storage != null)
            {
                DrawDependencies(e.Graphics, layout.ViewInfo);
            }
        }

        /// <summary>Draws an arrow from each shown parent appointment's end to its dependent's start.</summary>
        private void DrawDependencies(Graphics g, SchedulerViewInfoBase info)
        {
            using (var pen = new Pen(ForeColor) { CustomEndCap = new System.Drawing.Drawing2D.AdjustableArrowCap(3, 3) })
            {
                foreach (var dependency in storage.AppointmentDependencies.Items)
                {
                    var parent = info.AppointmentViewInfos.FirstOrDefault(a => Equals(a.Appointment.Id, dependency.ParentId));
                    var dependent = info.AppointmentViewInfos.FirstOrDefault(a => Equals(a.Appointment.Id, dependency.DependentId));
                    if (parent == null || dependent == null)
                    {
                        continue;
                    }

                    var from = new Point(parent.Bounds.Right, parent.Bounds.Top + parent.Bounds.Height / 2);
                    var to = new Point(dependent.Bounds.Left, dependent.Bounds.Top + dependent.Bounds.Height / 2);
                    var corner = new Point(Math.Max(from.X + 6, to.X - 6), from.Y);
                    g.DrawLines(pen, new[] { from, corner, new Point(corner.X, to.Y), to });
                }
            }
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            Invalidate();
        }

        /// <summary>The view drawn for a dragged copy still names the stored appointment.</summary>
        private static AppointmentViewInfo Rebind(AppointmentViewInfo view, Appointment stored)
        {
            if (view.Appointment == stored)
            {
                return view;
            }

            AppointmentViewInfo result = view is HorizontalAppointmentViewInfo ? new HorizontalAppointmentViewInfo(stored) : (AppointmentViewInfo)new VerticalAppointmentViewInfo(stored);
            result.Bounds = view.Bounds;
            result.Interval = view.Interval;
            return result;
        }

        /// <summary>The scheduler's own menu: delete for an appointment; go to today and, in a
        /// timeline, the next time scale for the cells.</summary>
        private SchedulerPopupMenu CreateMenu(SchedulerMenuItemId menuId, Appointment appointment)
        {
            var menu = new SchedulerPopupMenu(menuId);
            if (menuId == SchedulerMenuItemId.AppointmentMenu)
            {
                if (OptionsCustomization.AllowAppointmentDelete != UsedAppointmentType.None && storage != null)
                {
                    menu.Items.Add(new SchedulerMenuItem("Delete", (s, e) =>
                    {
                        var allow = new AppointmentOperationEventArgs(appointment);
                        AllowAppointmentDelete?.Invoke(this, allow);
                        if (allow.Allow && storage.DeleteAppointment(appointment))
                        {
                            SelectedAppointments.Remove(appointment);
                        }
                    }) { Id = SchedulerMenuItemId.Delete });
                }

                return menu;
            }

            // The default menu holds only Go to Today and, in a timeline with more than one scale,
            // Next Time Scale. The appointment menu holds only Delete. DevExpress's menus also
            // offer items such as New Appointment, Change View To and Open.
            menu.Items.Add(new SchedulerMenuItem("Go to Today", (s, e) => GoToDate(DateTime.Today)) { Id = SchedulerMenuItemId.GoToToday });
            if (ActiveView is TimelineView timeline && timeline.Scales.Count > 1)
            {
                menu.Items.Add(new SchedulerMenuItem("Next Time Scale", (s, e) =>
                {
                    var finest = timeline.Scales.Count(x => x.Enabled) - 1;
                    var next = (finest + 1) % timeline.Scales.Count;
                    for (var i = 0; i < timeline.Scales.Count; i++)
                    {
                        timeline.Scales[i].Enabled = i <= next;
                    }

                    Invalidate();
                }) { Id = SchedulerMenuItemId.SwitchTimeScales });
            }

            return menu;
        }

        private bool BeginDrag()
        {
            var source = drag.View.Appointment;
            var allow = new AppointmentOperationEventArgs(source);
            if (drag.Resize)
            {
                allow.Allow = OptionsCustomization.AllowAppointmentResize != UsedAppointmentType.None;
                AllowAppointmentResize?.Invoke(this, allow);
            }
            else
            {
                allow.Allow = OptionsCustomization.AllowAppointmentDrag != UsedAppointmentType.None;
                AllowAppointmentDrag?.Invoke(this, allow);
            }

            if (!allow.Allow)
            {
                return false;
            }

            drag.Started = true;
            drag.Edited = new Appointment(source.Type)
            {
                Start = source.Start,
                End = source.End,
                Subject = source.Subject,
                AllDay = source.AllDay,
                ResourceId = source.ResourceId,
                RowHandle = source.RowHandle,
                PercentComplete = source.PercentComplete,
            };
            drag.Edited.Id = source.Id;
            state.AreAppointmentsDragged = !drag.Resize;
            state.IsAppointmentResized = drag.Resize;
            return true;
        }

        /// <summary>
        /// Only the end edge starts a resize: the bottom edge, or the right edge in horizontal
        /// views. So every resize reports ResizedSide.AtEndTime, whereas DevExpress also lets the
        /// user drag the start edge.
        /// </summary>
        private bool IsResizeEdge(AppointmentViewInfo view, Point point)
        {
            return ActiveView.IsHorizontal ? point.X >= view.Bounds.Right - EdgeWidth : point.Y >= view.Bounds.Bottom - EdgeWidth;
        }

        private void Draw(CustomDrawObjectEventHandler handler, GraphicsCache cache, SchedulerObjectInfo info, Action drawDefault)
        {
            var e = new CustomDrawObjectEventArgs(info, cache, info.Bounds, drawDefault);
            handler?.Invoke(this, e);
            if (!e.Handled)
            {
                drawDefault();
            }
        }

        private void DrawHeader(Graphics g, SchedulerHeader header)
        {
            using (var brush = new SolidBrush(header.Appearance.BackColor.IsEmpty ? SystemColors.Control : header.Appearance.BackColor))
            {
                g.FillRectangle(brush, header.Bounds);
            }

            g.DrawRectangle(SystemPens.ControlDark, header.Bounds);
            TextRenderer.DrawText(g, header.Caption, Font, header.Bounds, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }

        private void DrawCell(Graphics g, SchedulerViewCellBase cell)
        {
            var back = cell.Selected && !cell.SelectionAppearance.BackColor.IsEmpty ? cell.SelectionAppearance.BackColor
                : cell.Selected ? SystemColors.Highlight
                : cell.Appearance.BackColor.IsEmpty ? BackColor : cell.Appearance.BackColor;
            using (var brush = new SolidBrush(back))
            using (var pen = new Pen(cell.Appearance.BorderColor.IsEmpty ? SystemColors.ControlLight : cell.Appearance.BorderColor))
            {
                g.FillRectangle(brush, cell.Bounds);
                g.DrawRectangle(pen, cell.Bounds);
            }

            if (cell is MonthSingleWeekCell month)
            {
                TextRenderer.DrawText(g, month.Date.Day.ToString(), Font, cell.Bounds, ForeColor, TextFormatFlags.Right | TextFormatFlags.Top);
            }
        }

        private void DrawAppointmentBackground(Graphics g, AppointmentViewInfo view)
        {
            using (var brush = new SolidBrush(view.Appearance.BackColor.IsEmpty ? SystemColors.Info : view.Appearance.BackColor))
            using (var border = new Pen(view.Selected ? SystemColors.Highlight : view.Appearance.BorderColor.IsEmpty ? SystemColors.ControlDark : view.Appearance.BorderColor, view.Selected ? 2 : 1))
            using (var status = new SolidBrush(view.Status.Color.IsEmpty ? SystemColors.ControlDark : view.Status.Color))
            {
                g.FillRectangle(brush, view.Bounds);
                g.FillRectangle(status, ActiveView.IsHorizontal ? new Rectangle(view.Bounds.Left, view.Bounds.Top, view.Bounds.Width, 3) : new Rectangle(view.Bounds.Left, view.Bounds.Top, 4, view.Bounds.Height));
                g.DrawRectangle(border, view.Bounds);
            }

            if (view is HorizontalAppointmentViewInfo bar && view.Appointment.PercentComplete > 0
                && (bar.Options.PercentCompleteDisplayType == PercentCompleteDisplayType.Bar || bar.Options.PercentCompleteDisplayType == PercentCompleteDisplayType.BarAndValue))
            {
                using (var done = new SolidBrush(bar.PercentCompleteColor))
                {
                    g.FillRectangle(done, bar.PercentCompleteBounds);
                }
            }
        }

        private static void DrawAppointmentItems(Graphics g, AppointmentViewInfo view)
        {
            foreach (var item in view.Items)
            {
                item.Draw(g);
            }
        }

        private void OnAppointmentsChanged(object sender, EventArgs e)
        {
            SelectedAppointments.RemoveAll(a => !storage.Appointments.Items.Contains(a));
            if (updateLevel == 0)
            {
                Invalidate();
            }
        }

        private sealed class DragState
        {
            public DragState(AppointmentViewInfo view, Point origin, bool resize)
            {
                View = view;
                Origin = origin;
                Resize = resize;
            }

            public AppointmentViewInfo View { get; }

            public Point Origin { get; }

            public bool Resize { get; }

            public bool Started { get; set; }

            public Appointment Edited { get; set; }
        }

        /// <summary>The scheduler's state as the state service reports it.</summary>
        private sealed class SchedulerStateService : ISchedulerStateService
        {
            public bool AreAppointmentsDragged { get; set; }

            /// <summary>
            /// This is always false in this stub, which runs no animations; DevExpress reports
            /// whether an animation is running.
            /// </summary>
            public bool IsAnimationActive => false;

            public bool IsAppointmentResized { get; set; }

            /// <summary>
            /// This is always false because this stub has no in-place editor; DevExpress reports
            /// whether one is open.
            /// </summary>
            public bool IsInplaceEditorOpened => false;

            public bool IsModalFormOpened { get; set; }

            public bool IsPopupMenuOpened { get; set; }
        }
    }
}
