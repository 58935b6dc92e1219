/*
 * Restyles DevExpress scheduler appointments and lays them out again so that preparation and
 * post-processing minutes show as labelled strips above and below the appointment body. The
 * constructor hooks three scheduler events and Dispose unhooks them. The customizing handler sets
 * colors from the appointment's source item, and the images handler replaces the default icons
 * with small bitmaps built from the item's style. The custom-draw handler rebuilds vi.Items for
 * vertical views and then draws with them. For horizontal views it only rewrites the start and end
 * time texts. Strip positions come from the day view rows when they can be found, and otherwise
 * from a proportional pixel-per-minute scale.
 */
using Nortavex.Controls.Extensions;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using DevExpress.Utils;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using OblaTec.BW2Browser.Settings;

namespace Nortavex.Controls.Calendar
{
    // Компонент для кастомизации внешнего вида отображения записей в календаре.
    public class AppointmentRenderer : System.IDisposable
    {
        /// <summary>
        /// Used as the icon width and height and as the height of the first body row holding the
        /// icons and the time range.
        /// </summary>
        private const int IMAGE_HEIGHT = 12;
        /// <summary>
        /// Vertical gap in pixels between a pre-processing line and the body, and between the first
        /// body row and the subject text.
        /// </summary>
        private const int BORDER_WIDTH = 5;
        private const string TIME_FORMAT = "H:mm";
        private readonly CustomSchedulerControl _schedulerControl;

        /// <summary>
        /// Subscribes at construction, so the renderer only affects the control while it is alive;
        /// call Dispose to detach the handlers.
        /// </summary>
        public AppointmentRenderer(CustomSchedulerControl schedulerControl)
        {
            if (schedulerControl == null)
            {
                throw new System.ArgumentNullException("schedulerControl");
            }

            _schedulerControl = schedulerControl;
            _schedulerControl.CustomDrawAppointment += CustomDrawAppointment;
            _schedulerControl.AppointmentViewInfoCustomizing += AppointmentViewInfoCustomizing;
            _schedulerControl.InitAppointmentImages += InitAppointmentImages;
        }

        public void Dispose()
        {
            _schedulerControl.CustomDrawAppointment -= CustomDrawAppointment;
            _schedulerControl.AppointmentViewInfoCustomizing -= AppointmentViewInfoCustomizing;
            _schedulerControl.InitAppointmentImages -= InitAppointmentImages;
        }

        /// <summary>
        /// In print preview, puts each text item after the first two onto one line and resizes its
        /// bounds to fit; MonthViewRender treats the first two as the start and end times.
        /// </summary>
        private static void FixTextItemSizeForWeekView(HorizontalAppointmentViewInfo vi, CustomDrawObjectEventArgs e)
        {
            // Reaches the non-public size calculation of the text item by reflection, because the
            // text changes after the item was sized.
            var methodInfo = typeof(ViewInfoHorizontalTextItem).GetMethod("CalcContentSize", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);

            foreach (var item in vi.Items
                .Where(xx => xx.GetType() == typeof(ViewInfoHorizontalTextItem))
                .Skip(2)
                .Cast<ViewInfoHorizontalTextItem>())
            {
                item.Text = item.Text.Replace(System.Environment.NewLine, " ");

                // Measures the new text against the appointment's inner bounds and keeps the
                // item's location, so only its size changes.
                Size sizeItem = (Size)methodInfo.Invoke(item, new object[]
                {
                    e.Cache, vi.InnerBounds
                });

                item.Bounds = new Rectangle(item.Bounds.Location, sizeItem);
            }
        }

        /// <summary>
        /// Measures a fixed sample string in the appointment font, with the width narrowed by one
        /// icon, to get the minimum height of a pre or post label strip.
        /// </summary>
        private static int GetTextHeight(CustomDrawObjectEventArgs e, VerticalAppointmentViewInfo vi)
        {
            return (int)e.Cache.CalcTextSize("10 min11utes", vi.Appearance.Font, vi.Appearance.TextOptions.GetStringFormat(TextOptions.DefaultOptionsCenteredWithEllipsis), e.Bounds.Width - IMAGE_HEIGHT).Height;
        }

        /// <summary>
        /// Handlers return early for appointments whose persistent object is already disposed, so
        /// no source item is read from them.
        /// </summary>
        private static bool IsDisposed(Appointment appointment)
        {
            return (appointment as IPersistentObject).IsDisposed;
        }

        private void AppointmentViewInfoCustomizing(object sender, AppointmentViewInfoCustomizingEventArgs e)
        {
            var appoitment = e.ViewInfo.Appointment;
            if (IsDisposed(appoitment))
            {
                return;
            }

            var sourceItem = appoitment.GetSourceItem();
            // An empty style background falls back to the global default color; the border, status
            // and text colors are copied as they are.
            e.ViewInfo.Appearance.BackColor = sourceItem.Style.BackGroundColor.IsEmpty ? ColorSettings.Instance.AppointmentDefaultBackgroundColor : sourceItem.Style.BackGroundColor;
            e.ViewInfo.Appearance.BorderColor = sourceItem.Style.BorderColor;
            e.ViewInfo.Status.Color = sourceItem.Style.BorderFillColor;
            e.ViewInfo.Appearance.ForeColor = sourceItem.Style.TextColor;
        }

        private void InitAppointmentImages(object sender, AppointmentImagesEventArgs e)
        {
            var appointment = e.ViewInfo.Appointment;
            if (IsDisposed(appointment))
            {
                return;
            }

            var sourceItem = appointment.GetSourceItem();
            // Clears the default images so that only the icons named in the style appear.
            e.ImageInfoList.Clear();
            // Icon names are separated by semicolons and trimmed, and blank entries are dropped:
            // "a; ;b" gives "a" and "b".
            var icons = sourceItem.Style.Icons.Split(new string[] { ";" }, System.StringSplitOptions.RemoveEmptyEntries)
                .Select(x => x.Trim())
                .Where(x => !string.IsNullOrEmpty(x))
                .ToList();

            foreach (var icon in icons)
            {
                var image = sourceItem.Style.skin.ControlSkin.get_GetImage(icon);
                // Each skin image is redrawn with bicubic scaling into a new square bitmap of
                // IMAGE_HEIGHT pixels, whatever its source size.
                System.Drawing.Image buffer = new System.Drawing.Bitmap(IMAGE_HEIGHT, IMAGE_HEIGHT);
                using (Graphics g = Graphics.FromImage(buffer))
                {
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                    g.DrawImage(image, 0, 0, IMAGE_HEIGHT, IMAGE_HEIGHT);
                }
                var imageInfo = new AppointmentImageInfo
                {
                    Image = buffer
                };
                e.ImageInfoList.Add(imageInfo);
            }
        }

        private void CustomDrawAppointment(object sender, CustomDrawObjectEventArgs e)
        {
            var appointmentViewInfo = e.ObjectInfo as IAppointmentView;
            if (appointmentViewInfo != null && IsDisposed(appointmentViewInfo.Appointment))
            {
                return;
            }

            // Horizontal views only get their time texts rewritten and are then drawn by the
            // default path, because Handled stays false for them.
            var monthViewInfo = e.ObjectInfo as HorizontalAppointmentViewInfo;

            if (monthViewInfo != null)
            {
                MonthViewRender(monthViewInfo, e);
            }


            var vi = e.ObjectInfo as VerticalAppointmentViewInfo;
            if (vi == null)
            {
                return;
            }

            var sourceItem = vi.Appointment.GetSourceItem();
            // Without preparation or post-processing minutes, the body fills the whole inner
            // bounds; otherwise it is squeezed between the two strips.
            if (sourceItem.Preparation == 0 && sourceItem.Postprocessing == 0)
            {
                DrawAppointmentWithoutProcessing(e, sourceItem, vi);
            }
            else
            {
                DrawAppointmentWithProcessing(e, sourceItem, vi);
            }

            // Draws the default appointment using the rebuilt Items collection, then sets Handled
            // to stop the scheduler drawing it a second time.
            e.DrawDefault();
            e.Handled = true;
        }

        private void DrawAppointmentWithoutProcessing(CustomDrawObjectEventArgs e, CalendarControl.Item sourceItem, VerticalAppointmentViewInfo vi)
        {
            //Text Scheduler Appoitment Head
            ViewInfoItemCollection collection = new ViewInfoItemCollection();
            CreateDefaultBody(vi, sourceItem, collection, vi.InnerBounds.Top, IMAGE_HEIGHT, vi.InnerBounds.Height);
            vi.Items.Clear();
            vi.Items.AddRange(collection);
        }

        private void DrawAppointmentWithProcessing(CustomDrawObjectEventArgs e, CalendarControl.Item sourceItem, VerticalAppointmentViewInfo vi)
        {
            var prep = sourceItem.Preparation;
            var postp = sourceItem.Postprocessing;
            // The real working interval is shifted by the preparation and post-processing minutes;
            // only the time of day is used for the row lookup.
            System.TimeSpan fromX = vi.Appointment.Start.AddMinutes(prep).TimeOfDay;
            System.TimeSpan untilX = vi.Appointment.End.AddMinutes(-postp).TimeOfDay;
            // Pixels per minute of the whole appointment. For example, 120 px over 60 minutes
            // gives 2, so 15 preparation minutes give y1 = Y + 30 and 10 post minutes give y2 = Y
            // + 100.
            double scale = vi.Bounds.Height / vi.Appointment.Duration.TotalMinutes;

            int? y1 = null;
            int? y2 = null;
            // Row geometry is skipped in print preview, which always uses the proportional
            // fallback below.
            if (!_schedulerControl.IsInPrintPreviewMode)
            {
                y1 = GetY(fromX);
                y2 = GetY(untilX);
            }

            // Falls back to the proportional scale when either time could not be mapped to a day
            // view row.
            if (!y1.HasValue || !y2.HasValue)
            {
                y1 = (int)(vi.Bounds.Y + prep * scale);
                y2 = (int)(vi.Bounds.Y + vi.Bounds.Height - postp * scale);
            }

            // DrawPre and DrawPost return the lines that bound the body, so both must run before
            // DrawBody.
            var col = new ViewInfoItemCollection();
            var linePre = DrawPre(e, prep, y1.Value, vi, col);
            var linePost = DrawPost(e, postp, y2.Value, vi, col);
            DrawBody(linePost, linePre, vi, sourceItem, col);

            vi.Items.Clear();
            vi.Items.AddRange(col);
        }

        /// <summary>
        /// Maps a time of day to a screen Y inside the matching day view row, interpolating
        /// linearly. Example: a row at Y = 200, 20 px high, spanning 30 minutes, with the time 10
        /// minutes past its start gives 200 + 6 = 206.
        /// </summary>
        private int? GetY(System.TimeSpan timeOfDay)
        {
            var dayView = (DayViewInfo)_schedulerControl.ActiveView.ViewInfo;
            // Returns null when the active view is not laid out in day columns, so the caller uses
            // its own scale.
            if (dayView.CellContainers.FirstOrDefault() is DayViewColumn == false)
            {
                return null;
            }

            int prevRowsHeight = 0;
            var rows = (List<DayViewRow>)dayView.Rows;
            int index = rows.FindIndex(x => x.Interval.Contains(timeOfDay));
            if (index < 0)
            {
                return null;
            }
            var currentRow = rows[index];
            double scale = currentRow.Bounds.Height / currentRow.Interval.Duration.TotalMinutes;
            return currentRow.Bounds.Y + prevRowsHeight + (int)(scale * (timeOfDay - currentRow.Interval.Start).TotalMinutes);
        }

        private void MonthViewRender(HorizontalAppointmentViewInfo vi, CustomDrawObjectEventArgs e)
        {
            var item = vi.Appointment.GetSourceItem();

            // Print preview first fixes the sizes of the extra text items, even when there are no
            // processing minutes.
            if (_schedulerControl.IsInPrintPreviewMode)
            {
                FixTextItemSizeForWeekView(vi, e);
            }

            if (item.Preparation == 0 && item.Postprocessing == 0)
            {
                return;
            }

            // Expects the first two plain text items to hold the start and end times; with fewer
            // than two, the texts are left unchanged.
            var items = vi.Items
                .Where(xx => xx.GetType() == typeof(ViewInfoHorizontalTextItem))
                .Take(2)
                .Cast<ViewInfoHorizontalTextItem>()
                .ToList();

            if (items.Count() < 2)
            {
                return;
            }

            var prep = item.Preparation;
            var postp = item.Postprocessing;

            // Outside print preview, 9:00 to 10:00 with 15 preparation and 10 post minutes shows
            // as 9:15 and 9:50; print preview keeps the raw times.
            var start = _schedulerControl.IsInPrintPreviewMode ? vi.Appointment.Start : vi.Appointment.Start.AddMinutes(prep);
            var end = _schedulerControl.IsInPrintPreviewMode ? vi.Appointment.End : vi.Appointment.End.AddMinutes(-postp);

            items.First().Text = start.ToString(TIME_FORMAT);
            items.Last().Text = end.ToString(TIME_FORMAT);
        }

        /// <summary>
        /// Builds the bottom strip: a minutes label and a one-pixel separator line. It returns the
        /// strip's top edge, which becomes the lower limit of the body.
        /// </summary>
        private int DrawPost(CustomDrawObjectEventArgs e, int originalPostTime, int y2, VerticalAppointmentViewInfo vi, ViewInfoItemCollection collection)
        {
            int x = vi.Bounds.X;
            int y = vi.Bounds.Y;
            int width = vi.Bounds.Width;
            int height = vi.Bounds.Height;

            // With no post-processing, the body reaches the bottom edge of the bounds.
            if (originalPostTime == 0)
            {
                return y + height;
            }

            int innerX = vi.InnerBounds.X;
            int borderIndex = vi.Selected ? 2 : 1;
            // The strip runs from y2 to the bottom, but is grown upward to at least one text line,
            // so the label stays readable when the minutes are few.
            int h = y + height - y2;
            int textHeight = GetTextHeight(e, vi);

            if (h < textHeight)
            {
                h = textHeight;
            }

            int textY = y + height - h;

            var txt = new CustomViewInfoHorizontalTextItem
            {
                Text = $"{originalPostTime} {TextSettings.Instance.Minutes}",
                Bounds = new System.Drawing.Rectangle(innerX + 1, textY - 1, width - 1 - 1, h - 1)
            };

            InitText(txt);

            // The separator is inset by the border width, which is 2 px when the appointment is
            // selected and 1 px otherwise, so it does not cover the border.
            e.Cache.FillRectangle(new SolidBrush(ColorSettings.Instance.PreOrPostProcessingLine), new Rectangle(x + borderIndex, textY - 1, width - borderIndex - borderIndex, 1));
            collection.Add(txt);
            return textY;
        }

        /// <summary>
        /// Gives a label fixed black Tahoma text; the Use flags make the item's own fore color and
        /// text options win over the appointment's appearance.
        /// </summary>
        private void InitText(ViewInfoHorizontalTextItem item)
        {
            item.Appearance.ForeColor = System.Drawing.Color.Black;
            item.Appearance.Font = new System.Drawing.Font("Tahoma", 8.5f);
            item.Appearance.Options.UseForeColor = true;
            item.Appearance.Options.UseTextOptions = true;
        }

        /// <summary>
        /// Builds the top strip in the same way as DrawPost and returns the Y of the separator line
        /// below it, which bounds the body from above.
        /// </summary>
        private int DrawPre(CustomDrawObjectEventArgs e, int originalPreTime, int y1, VerticalAppointmentViewInfo vi, ViewInfoItemCollection collection)
        {
            int x = vi.Bounds.X;
            int y = vi.Bounds.Y;

            if (originalPreTime == 0)
            {
                return y;
            }

            int width = vi.Bounds.Width;
            int borderIndex = vi.Selected ? 2 : 1;

            int innerX = vi.InnerBounds.X;
            // Strip height runs from the top of the bounds to y1 and is at least one text line.
            int h = y1 - y;
            int textHeight = GetTextHeight(e, vi);

            if (h < textHeight)
            {
                h = textHeight;
            }

            int lineY = y + h;

            var txt = new CustomViewInfoHorizontalTextItem
            {
                Text = $"{originalPreTime} {TextSettings.Instance.Minutes}",
                Bounds = new System.Drawing.Rectangle(innerX - 1, y, width - 1 - 1, h)
            };

            InitText(txt);

            e.Cache.FillRectangle(new SolidBrush(ColorSettings.Instance.PreOrPostProcessingLine), new Rectangle(x + borderIndex, lineY - 1, width - borderIndex - borderIndex, 1));
            collection.Add(txt);
            return lineY;
        }

        /// <summary>
        /// Lays out the body between the two strip lines.
        /// </summary>
        private void DrawBody(int linePost, int linePre, VerticalAppointmentViewInfo vi, CalendarControl.Item sourceItem, ViewInfoItemCollection collection)
        {
            // If the scheduler produced no plain text items, no body is added, and only the pre
            // and post labels remain.
            var hasTexts = vi.Items.Any(xx => xx.GetType() == typeof(ViewInfoHorizontalTextItem));
            if (!(hasTexts)) { return; }

            // Example: linePre 130 and linePost 200 give top 135, height 65 and a full 12 px icon
            // row; a gap under 12 px shrinks the icon row to that gap.
            int top = linePre + BORDER_WIDTH;
            var height = linePost - top;
            var imageHeight = IMAGE_HEIGHT;

            if (height < IMAGE_HEIGHT)
            {
                imageHeight = height;
            }

            CreateDefaultBody(vi, sourceItem, collection, top, imageHeight, height);
        }

        /// <summary>
        /// Fills one area in three steps: icons first, then the time range to their right, then the
        /// subject below if there is room.
        /// </summary>
        private void CreateDefaultBody(VerticalAppointmentViewInfo vi, CalendarControl.Item sourceItem, ViewInfoItemCollection collection, int top, int imageHeight, int height)
        {
            var icons = AddImageItem(vi, top, imageHeight, collection);
            AddTimeTextItem(vi, sourceItem, top, imageHeight, icons, collection);
            TryAddSubjectTextItem(vi, sourceItem, top, height, collection);
        }

        /// <summary>
        /// Reuses the image items already in vi.Items. Each sits 17 px to the right of the one
        /// before (12 px of icon and a 5 px gap). Returns how many were placed.
        /// </summary>
        private int AddImageItem(AppointmentViewInfo vi, int top, int imageHeight, ViewInfoItemCollection collection)
        {
            var images = vi.Items.Where(xx => xx is ViewInfoImageItem).Cast<ViewInfoImageItem>().ToList();
            int i = 0;

            for (; i < images.Count; i++)
            {
                var icon = images[i];
                Point p = new Point(vi.InnerBounds.Left + 17 * i, top);
                Size s = new Size(IMAGE_HEIGHT, imageHeight);
                icon.Bounds = new Rectangle(p, s);
                collection.Add(icon);
            }

            return i;
        }

        private void AddTimeTextItem(AppointmentViewInfo vi, CalendarControl.Item sourceItem, int top, int imageHeight, int imageCount, ViewInfoItemCollection collection)
        {
            var prep = sourceItem.Preparation;
            var postp = sourceItem.Postprocessing;
            var trueStart = vi.Appointment.Start.AddMinutes(prep);
            var trueEnd = vi.Appointment.End.AddMinutes(-postp);
            string text = string.Format("{0}-{1}", trueStart.ToString(TIME_FORMAT), trueEnd.ToString(TIME_FORMAT));

            // The time text starts after the icons, for example 34 px in for two icons, and is cut
            // with an ellipsis if it does not fit.
            int iconSize = 17 * imageCount;

            var time = new ViewInfoHorizontalTextItem
            {
                Text = text,
                Bounds = new Rectangle(vi.InnerBounds.Left + iconSize, top, vi.InnerBounds.Width - iconSize, imageHeight)
            };

            InitText(time);
            time.Appearance.TextOptions.Trimming = Trimming.EllipsisCharacter;
            collection.Add(time);
        }

        private void TryAddSubjectTextItem(AppointmentViewInfo vi, CalendarControl.Item sourceItem, int top, int height, ViewInfoItemCollection collection)
        {
            // The space left under the first row and the gap. For example, height 65 gives 48, so
            // a subject box 48 px high starts 17 px below the top; height 29 leaves only 12, so no
            // subject is shown.
            var emptySpase = height - IMAGE_HEIGHT - BORDER_WIDTH;

            if (emptySpase <= IMAGE_HEIGHT)
            {
                return;
            }

            var topText = top + IMAGE_HEIGHT + BORDER_WIDTH;

            var text = new ViewInfoHorizontalTextItem
            {
                Text = sourceItem.Text,
                Bounds = new Rectangle(vi.InnerBounds.Left, topText, vi.InnerBounds.Width, emptySpase)
            };

            InitText(text);
            text.Appearance.TextOptions.Trimming = Trimming.EllipsisCharacter;
            // The subject wraps from the top-left corner and is cut with an ellipsis when it
            // overflows its box.
            text.Appearance.TextOptions.VAlignment = VertAlignment.Top;
            text.Appearance.TextOptions.HAlignment = HorzAlignment.Near;
            text.Appearance.TextOptions.WordWrap = WordWrap.Wrap;
            collection.Add(text);
        }
    }
}
