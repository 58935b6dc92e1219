/*
 * Draws Gantt-style appointment bars in a DevExpress scheduler by hooking three of its events in
 * the constructor and detaching them in Dispose. Before drawing, the view-info customizing handler
 * sets the colors and progress options. The draw handler then reads each appointment's item type
 * from its custom fields. Subprojects and milestones are painted by hand and mark the event
 * handled so the default drawing is suppressed. All other items get a blue progress overlay, while
 * Handled stays false so the scheduler still runs its own drawing.
 */
using System;
using System.Drawing;
using System.Reflection;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using Nortavex.Controls.Gantt.Helpers;

namespace Nortavex.Controls.Gantt
{
    /// <summary>
    ///     Render of appointments.
    /// </summary>
    public class GanttAppointmentRenderer
        : IDisposable
    {
        /// <summary>
        /// Set once in the constructor and used by Dispose to detach the handlers, after which it
        /// is cleared to null.
        /// </summary>
        private SchedulerControl _schedulerControl;

        /// <summary>
        ///     Constructor of a class <see cref="GanttAppointmentRenderer" />.
        /// </summary>
        /// <param name="schedulerControl">Instance of class <see cref="SchedulerControl" />.</param>
        public GanttAppointmentRenderer(SchedulerControl schedulerControl)
        {
            if (schedulerControl == null)
            {
                throw new ArgumentNullException(nameof(schedulerControl));
            }

            _schedulerControl                                    =  schedulerControl;
            // One handler serves both the foreground and the background draw events, so it runs
            // for each of them.
            _schedulerControl.CustomDrawAppointment              += CustomDrawAppointment;
            _schedulerControl.CustomDrawAppointmentBackground    += CustomDrawAppointment;
            _schedulerControl.AppointmentViewInfoCustomizing     += AppointmentViewInfoCustomizing;
        }

        /// <inheritdoc />
        public void Dispose()
        {
            _schedulerControl.CustomDrawAppointment -= CustomDrawAppointment;
            _schedulerControl.CustomDrawAppointmentBackground -= CustomDrawAppointment;
            _schedulerControl.AppointmentViewInfoCustomizing -= AppointmentViewInfoCustomizing;
            _schedulerControl = null!;
        }

        private static void RenderBorder(CustomDrawObjectEventArgs e, HorizontalAppointmentViewInfo viewInfo)
        {
            if (!viewInfo.Selected)
            {
                return;
            }

            var fillBrush = viewInfo.Appearance.GetBorderBrush(e.Cache);
            e.Cache.FillRectangle(fillBrush, viewInfo.TopBorderBounds);
            e.Cache.FillRectangle(fillBrush, viewInfo.BottomBorderBounds);
            e.Cache.FillRectangle(fillBrush, viewInfo.LeftBorderBounds);
            e.Cache.FillRectangle(fillBrush, viewInfo.RightBorderBounds);
        }

        private static void RenderDefaultItem(CustomDrawObjectEventArgs e, HorizontalAppointmentViewInfo viewInfo)
        {
            // PercentCompleteBounds is not public, so it is read through reflection and unboxed to
            // a Rectangle.
            var percentBounds = (Rectangle) typeof(HorizontalAppointmentViewInfo).GetProperty("PercentCompleteBounds", BindingFlags.Instance | BindingFlags.NonPublic)
                                                                                 .GetValue(viewInfo, null)!;

            // A zero width means there is no completed span to draw, so no overlay is painted.
            if (percentBounds.Width != 0)
            {
                // Takes only the horizontal extent of the progress area and stretches it to the
                // full height of the drawn bounds.
                var progressRectangle = new Rectangle(percentBounds.X, e.Bounds.Y, percentBounds.Width, e.Bounds.Height);
                viewInfo.Cache.FillRectangle(Color.FromArgb(0, 114, 198), progressRectangle);
            }
        }

        private static void RenderMilestone(CustomDrawObjectEventArgs e, HorizontalAppointmentViewInfo viewInfo)
        {
            var fillColor = Color.Black;

            if (viewInfo.Selected)
            {
                fillColor = Color.DimGray;
            }

            var milestoneRectangle = e.Bounds;
            var width              = milestoneRectangle.Width;
            // Shrinks the bounds to a 10x10 square that keeps the top edge. For example, X=100 and
            // width 40 give a square at X=100+20-5=115, centered horizontally.
            milestoneRectangle.Width = milestoneRectangle.Height = 10;
            milestoneRectangle.X     += width / 2 - 5;
            e.Cache.FillRectangle(fillColor, milestoneRectangle);
        }

        private static void RenderSubproject(CustomDrawObjectEventArgs e, HorizontalAppointmentViewInfo viewInfo)
        {
            var fillColor = Color.Black;

            if (viewInfo.Selected)
            {
                fillColor = Color.DimGray;
            }

            // Draws a 10-pixel-high bar across the full width, then 10x20 caps at each end. For
            // example, X=50 and width 200 place the end cap at X=240.
            var lineRectangle = e.Bounds;
            lineRectangle.Height = 10;
            e.Cache.FillRectangle(fillColor, lineRectangle);

            var startRectangle = e.Bounds;
            startRectangle.Width  = 10;
            startRectangle.Height = 20;
            e.Cache.FillRectangle(fillColor, startRectangle);

            var endRectangle = e.Bounds;
            endRectangle.X      = endRectangle.X + endRectangle.Width - 10;
            endRectangle.Width  = 10;
            endRectangle.Height = 20;
            e.Cache.FillRectangle(fillColor, endRectangle);
        }

        private void AppointmentViewInfoCustomizing(Object sender, AppointmentViewInfoCustomizingEventArgs e)
        {
            if (e.ViewInfo is not HorizontalAppointmentViewInfo viewInfo)
            {
                return;
            }

            // Light blue is the default for every horizontal item; plain appointments override it
            // below with grey.
            e.ViewInfo.Appearance.BackColor  = Color.FromArgb(205, 230, 247);
            e.ViewInfo.Appearance.BackColor2 = Color.FromArgb(205, 230, 247);

            if (viewInfo.Appointment.GetItemType() == GanttItemType.Appointment)
            {
                viewInfo.Appearance.FontStyleDelta = FontStyle.Italic;
                viewInfo.Appearance.Options.UseFont = true;
                viewInfo.Appearance.BackColor = Color.FromArgb(222, 226, 230);
                viewInfo.Appearance.BackColor2 = Color.FromArgb(222, 226, 230);
                // Plain appointments show no percent-complete indicator, so no progress overlay
                // area is produced for them.
                viewInfo.Options.PercentCompleteDisplayType = PercentCompleteDisplayType.None;
            }
            else
            {
                // The progress color setter is not public, so reflection assigns the same blue
                // that RenderDefaultItem paints.
                typeof(HorizontalAppointmentViewInfo).GetProperty("PercentCompleteColor", BindingFlags.Instance | BindingFlags.NonPublic)
                                                     .SetValue(viewInfo, Color.FromArgb(0, 114, 198), null);
            }

            e.ViewInfo.Status.Color = Color.FromArgb(205, 230, 247);
        }

        private void CustomDrawAppointment(Object sender, CustomDrawObjectEventArgs e)
        {
            if (e.ObjectInfo is not HorizontalAppointmentViewInfo viewInfo)
            {
                return;
            }

            var appointment = viewInfo.Appointment;

            // Disposed appointments are skipped before their custom fields are read.
            if (appointment.IsDisposed)
            {
                return;
            }

            switch (appointment.GetItemType())
            {
                case GanttItemType.Subproject:
                    RenderSubproject(e, viewInfo);
                    // Handled set to true suppresses the scheduler's default appointment drawing
                    // for this object.
                    e.Handled = true;

                    return;

                case GanttItemType.Milestone:
                    RenderMilestone(e, viewInfo);
                    e.Handled = true;

                    return;

                default:
                    // Handled is left false here, so the default drawing still runs for these
                    // items.
                    RenderDefaultItem(e, viewInfo);

                    return;
            }
        }
    }
}
