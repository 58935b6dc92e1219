/*
 * Builds a landscape A4 report that draws the manager's Gantt items as a chart, and opens it in a
 * print preview. A Context takes the project's date range, picks a day or week scale, and then
 * holds every label and line the report is made from. InitReport rebuilds the detail band by
 * loading the header row, the item rows, the weekend shading and the dependency arrows, in that
 * order, because each step reads positions or counts stored by the steps before it. The preview
 * toolbar binds date and scale editors to the same Context. Its refresh button reruns InitReport
 * and regenerates the document, so edits take effect.
 */
using OblaTec.BW2Browser;
using DevExpress.Drawing.Printing;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Shape;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Gantt
{
    /// <summary>
    /// Holds no state beyond the fixed colours; each PrintPreview call works on its own Context.
    /// </summary>
    internal class GanttPrintingManager
    {
        /// <summary>
        /// Shared state for one preview: the range and scale set in the toolbar, plus the controls
        /// produced by each Load step, which later steps and the refresh path read and replace.
        /// </summary>
        private class Context
        {
            /// <summary>
            /// Width in report pixels of one day or week column; bars widen by this amount for each
            /// further column they cover.
            /// </summary>
            public const int CellWidht = 50;

            public GanttControlManager Manager { get; }

            public DateTime BeginTime { get; set; }

            public DateTime EndTime { get; set; }

            public TimeScale TimeScale { get; set; }

            public Context(GanttControlManager manager)
            {
                Manager = manager;

                // The first item of type Project defines the range; with no such item, both ends
                // stay default(DateTime).
                GanttItem projectItem = Manager.Items.FirstOrDefault(i => i.Type == GanttItemType.Project);

                BeginTime = projectItem?.StartDate ?? default(DateTime);
                EndTime = projectItem?.EndDate ?? default(DateTime);

                TimeSpan projectDuration = EndTime - BeginTime;

                // TimeSpan.Days counts whole days only, so a span of 90 days and 23 hours still
                // uses Day, while 91 days switches to Week columns.
                TimeScale = projectDuration.Days > 90 ? TimeScale.Week : TimeScale.Day;
            }

            public XtraReport Report { get; set; }

            /// <summary>
            /// Keys 0 to 2 are the name, start and end columns; keys from 3 are one column per
            /// period in left-to-right order, each tagged with its DateTime.
            /// </summary>
            public Dictionary<int, XRLabel> Headers { get; set; }

            /// <summary>
            /// Labels of the upper header row, which group date columns into weeks (Day scale) or
            /// months (Week scale).
            /// </summary>
            public List<XRLabel> Periods { get; set; }

            public List<XRLabel> Weekends { get; set; }

            /// <summary>
            /// Per item, its cells keyed by header index; the entry count also fixes where the next
            /// row is placed.
            /// </summary>
            public Dictionary<GanttItem, Dictionary<int, XRLabel>> Rows { get; set; }

            /// <summary>
            /// Bar for each item that overlaps at least one date column; items outside the range,
            /// and project rows, have no entry.
            /// </summary>
            public Dictionary<GanttItem, XRLabel> PlannedItems { get; set; }

            public Dictionary<GanttItem, XRLabel> CompletedItems { get; set; }

            /// <summary>
            /// Arrow controls per dependent item, covering all of its drawn predecessors.
            /// </summary>
            public Dictionary<GanttItem, List<XRControl>> Links { get; set; }

            public float HeadersHeight { get; private set; }

            /// <summary>
            /// Takes the tallest header label, which is 40 for the fixed columns, so rows start
            /// below both 20-pixel date header rows. Max throws on an empty sequence, so Headers
            /// must hold at least the fixed columns.
            /// </summary>
            public void RefreshHeadersHeight()
            {
                HeadersHeight = Headers.Select(i => i.Value.HeightF).Max();
            }

            /// <summary>
            /// Yields the start of every column from BeginTime to EndTime: one per day, or one per
            /// week starting on a Monday. Being an iterator, the end-before-begin check runs on
            /// first enumeration, not on the call.
            /// </summary>
            public IEnumerable<DateTime> GetRangeOfPeriod()
            {
                if (EndTime.Date < BeginTime.Date)
                {
                    throw new ArgumentOutOfRangeException(nameof(EndTime));
                }

                DateTime beginDay = BeginTime.Date;

                if (TimeScale == TimeScale.Week && beginDay.DayOfWeek != DayOfWeek.Monday)
                {
                    // Week columns start on Monday. DayOfWeek numbers Sunday as 0, so a Wednesday
                    // (3) steps back 2 days and a Sunday steps back 6.
                    beginDay = beginDay.Date.AddDays(-(beginDay.DayOfWeek == DayOfWeek.Sunday ? 6 : ((int)beginDay.DayOfWeek - 1)));
                }

                // The last column is the one whose start is on or before EndTime's date, so in
                // Week scale the final week may extend past EndTime.
                while (EndTime.Date >= beginDay.Date)
                {
                    yield return beginDay.Date;

                    switch (TimeScale)
                    {
                        case TimeScale.Day:
                            beginDay = beginDay.Date.AddDays(1);
                            break;
                        case TimeScale.Week:
                            beginDay = beginDay.Date.AddDays(7);
                            break;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(TimeScale));
                    }
                }
            }

            /// <summary>
            /// Same Monday shift as in GetRangeOfPeriod, treating Sunday as the last day of the
            /// week; the time of day is dropped.
            /// </summary>
            public DateTime GetMonday(DateTime date)
            {
                return date.Date.AddDays(-(date.DayOfWeek == DayOfWeek.Sunday ? 6 : ((int)date.DayOfWeek - 1)));
            }

            /// <summary>
            /// Tells whether the item span overlaps the column starting at date, which covers one
            /// day, or seven days in Week scale. The item counts from the date of beginTime and
            /// ends exclusively at endTime, so a task ending at midnight does not reach that day's
            /// column.
            /// </summary>
            public bool IsInclude(DateTime beginTime, DateTime endTime, DateTime date)
            {
                DateTime endDate = date;

                if (TimeScale == TimeScale.Week)
                {
                    endDate = date.AddDays(6);
                }

                // A zero-length item is stretched to the end of its day, so it still occupies one
                // column.
                if (endTime - beginTime == TimeSpan.Zero)
                {
                    endTime = endTime.Date.AddDays(1);
                }

                // Example in Day scale: an item from Tuesday 10:00 to Thursday 00:00 matches the
                // Tuesday and Wednesday columns, but not Thursday, since Thursday 00:00 is not
                // earlier than endTime.
                return beginTime.Date <= endDate && date < endTime;
            }
        }

        /// <summary>
        /// Entry in the time-scale lookup: the translated caption is shown, and the enum value is
        /// bound to Context.TimeScale.
        /// </summary>
        private class TimeScaleInfo
        {
            public string Caption { get; set; }

            public TimeScale Value { get; set; }
        }

        private class LinePointsInfo
        {
            public PointF StartPoint { get; set; }

            public PointF FinishPoint { get; set; }
        }

        /// <summary>
        /// taskColor and zeroTaskColor fill planned bars, and progressTaskColor fills the completed
        /// part drawn over them.
        /// </summary>
        private readonly Color taskColor = Color.FromArgb(204, 230, 247);
        private readonly Color zeroTaskColor = Color.FromArgb(204, 230, 247);
        private readonly Color progressTaskColor = Color.FromArgb(0, 115, 197);
        private readonly Color headerColor = Color.Silver;
        private readonly Color weekendColor = Color.LightPink;

        /// <summary>
        /// Builds the report for the current range, adds the custom toolbar items and shows the
        /// preview; later rebuilds reuse the same Context and XtraReport.
        /// </summary>
        public void PrintPreview(GanttControlManager manager)
        {
            Context context = new Context(manager);
            
            InitReport(context);

            ReportPrintTool reportPrintTool = new ReportPrintTool(context.Report, false);
            InitToolbar(context, reportPrintTool);

            // The report and the print tool live as long as the preview form, so both are disposed
            // when that form is disposed.
            reportPrintTool.PreviewForm.Disposed += (s, e) =>
            {
                context.Report.Dispose();
                reportPrintTool.Dispose();
            };

            reportPrintTool.ShowPreview();
        }

        /// <summary>
        /// Adds start, end, scale and refresh items to the preview toolbar and hides stock
        /// commands. The editors only write into Context; nothing is rebuilt until refresh is
        /// clicked.
        /// </summary>
        private void InitToolbar(Context context, ReportPrintTool reportPrintTool)
        {
            // Batches the toolbar changes; the finally block makes EndUpdate run even if a step
            // inside throws.
            reportPrintTool.PreviewForm.PrintBarManager.BeginUpdate();

            try
            {
                Bar bar = reportPrintTool.PreviewForm.PrintBarManager.Bars["Toolbar"];

                // One repository serves both date editors. Its limits are copied when the toolbar
                // is built, so the editors accept only dates within the range the preview opened
                // with.
                RepositoryItem datePickerRepo = new RepositoryItemDateEdit
                {
                    MinValue = context.BeginTime,
                    MaxValue = context.EndTime,
                    ShowClear = false
                };

                BarItem beginTimeItem = new BarEditItem(reportPrintTool.PreviewForm.PrintBarManager, datePickerRepo);
                // OnPropertyChanged writes into Context.BeginTime whenever the editor value
                // changes.
                beginTimeItem.DataBindings.Add("EditValue", context, nameof(Context.BeginTime), false, DataSourceUpdateMode.OnPropertyChanged);
                beginTimeItem.Caption = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("*StartDate");
                reportPrintTool.PreviewForm.PrintBarManager.Items.Add(beginTimeItem);

                // Every new item is inserted before the toolbar's last link. Using the same anchor
                // each time keeps them in the order added: start, end, scale, refresh, then that
                // last link.
                BarItemLink latestBarItemLink = bar.ItemLinks[bar.ItemLinks.Count - 1];
                BarItemLink beginTimeBarItemLink = bar.InsertItem(latestBarItemLink, beginTimeItem);
                // Starts a separator group before the custom items.
                beginTimeBarItemLink.BeginGroup = true;
                beginTimeBarItemLink.Width = 100;

                BarItem endTimeItem = new BarEditItem(reportPrintTool.PreviewForm.PrintBarManager, datePickerRepo);
                endTimeItem.DataBindings.Add("EditValue", context, nameof(Context.EndTime), false, DataSourceUpdateMode.OnPropertyChanged);
                endTimeItem.Caption = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("*EndDate");
                reportPrintTool.PreviewForm.PrintBarManager.Items.Add(endTimeItem);

                BarItemLink endTimeBarItemLink = bar.InsertItem(latestBarItemLink, endTimeItem);
                endTimeBarItemLink.Width = 100;

                // Drop-down for the scale, valued by TimeScale; it shows only the caption column,
                // with no header and no editable text.
                RepositoryItemLookUpEdit lookUpRepo = new RepositoryItemLookUpEdit
                {
                    ImmediatePopup = true,
                    DataSource = new List<TimeScaleInfo>
                    {
                        new TimeScaleInfo
                        {
                            // Captions come from the translation service, keyed by the enum name.
                            Caption = context.Manager.BusinessItem.Portal.Translation.GetTranslationText(Enum.GetName(typeof(TimeScale), TimeScale.Day)),
                            Value = TimeScale.Day
                        },
                        new TimeScaleInfo
                        {
                            Caption = context.Manager.BusinessItem.Portal.Translation.GetTranslationText(Enum.GetName(typeof(TimeScale), TimeScale.Week)),
                            Value = TimeScale.Week
                        }
                    },
                    ValueMember = nameof(TimeScaleInfo.Value),
                    DisplayMember = nameof(TimeScaleInfo.Caption),
                    TextEditStyle = TextEditStyles.HideTextEditor
                };
                lookUpRepo.Columns.Add(new LookUpColumnInfo(nameof(TimeScaleInfo.Caption)));
                lookUpRepo.ShowHeader = false;

                BarItem timeScaleItem = new BarEditItem(reportPrintTool.PreviewForm.PrintBarManager, lookUpRepo);
                // Bound like the dates, so a choice only updates Context.TimeScale until refresh.
                timeScaleItem.DataBindings.Add("EditValue", context, nameof(Context.TimeScale), false, DataSourceUpdateMode.OnPropertyChanged);
                timeScaleItem.Caption = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("*_Unit_ID");
                reportPrintTool.PreviewForm.PrintBarManager.Items.Add(timeScaleItem);

                bar.InsertItem(latestBarItemLink, timeScaleItem).Width = 100;

                BarItem refreshItem = new BarButtonItem(reportPrintTool.PreviewForm.PrintBarManager, context.Manager.BusinessItem.Portal.Translation.GetTranslationText("Refresh"));
                refreshItem.ImageOptions.ImageUri.Uri = "Refresh";
                // Rebuilds the bands from the edited Context and regenerates the preview pages
                // through the business item; nothing happens when BusinessItem is null.
                refreshItem.ItemClick += (s, e) =>
                {
                    context.Manager.BusinessItem?.ExecuteAsInteractive<IInteractive>(i =>
                    {
                        this.InitReport(context);
                        reportPrintTool.Report.CreateDocument();
                    }, null);
                };
                bar.InsertItem(latestBarItemLink, refreshItem);

                // Hides the menu bar and, below, every link of several stock preview commands
                // looked up by item name.
                reportPrintTool.PreviewForm.PrintBarManager.Bars["Main Menu"].Visible = false;

                HideItemLinks(reportPrintTool.PreviewForm.PrintBarManager.Items["bbiFillBackground"]);
                HideItemLinks(reportPrintTool.PreviewForm.PrintBarManager.Items["bbiSave"]);
                HideItemLinks(reportPrintTool.PreviewForm.PrintBarManager.Items["bbiFind"]);
                HideItemLinks(reportPrintTool.PreviewForm.PrintBarManager.Items["bbiOpen"]);
                HideItemLinks(reportPrintTool.PreviewForm.PrintBarManager.Items["bbiWatermark"]);
            }
            finally
            {
                reportPrintTool.PreviewForm.PrintBarManager.EndUpdate();
            }
        }

        /// <summary>
        /// Hides each link of the item, on whichever bar it appears, while the item stays
        /// registered with the bar manager.
        /// </summary>
        private void HideItemLinks(BarItem item)
        {
            foreach (BarItemLink link in item.Links)
            {
                link.Visible = false;
            }
        }

        /// <summary>
        /// Creates the report on first use and otherwise reuses it, clearing all bands so that a
        /// refresh replaces the whole layout.
        /// </summary>
        private void InitReport(Context context)
        {
            if (context.Report == null)
            {
                context.Report = new XtraReport();
            }

            // BeginInit and EndInit wrap the changes, so the report applies them together.
            context.Report.BeginInit();

            context.Report.Bands.Clear();

            context.Report.PaperKind = DXPaperKind.A4;
            context.Report.Landscape = true;
            // With pixel units at 96 DPI, every coordinate and size in this class is in screen
            // pixels.
            context.Report.ReportUnit = ReportUnit.Pixels;
            context.Report.Dpi = 96;
            // Set before the detail band is built, because headers and rows derive their fonts
            // from Report.Font.
            context.Report.Font = new Font("Arial", 9.75f);

            context.Report.Margins = new Margins(17, 17, 13, 17);

            context.Report.Version = "18.2";

            context.Report.Bands.Add(GetTopMarginBand());
            context.Report.Bands.Add(GetBottomMarginBand());
            // The detail band holds the whole chart as absolutely placed controls.
            context.Report.Bands.Add(GetDetailBand(context));

            context.Report.EndInit();
        }

        private TopMarginBand GetTopMarginBand()
        {
            TopMarginBand band = new TopMarginBand();
            band.Height = 17;
            band.Name = "TopMargin";
            return band;
        }

        private BottomMarginBand GetBottomMarginBand()
        {
            BottomMarginBand band = new BottomMarginBand();
            band.Height = 17;
            band.Name = "BottomMargin";
            return band;
        }

        /// <summary>
        /// The Load steps must run in this order: rows need the header positions and height,
        /// weekends need the row count, and links need the planned bars.
        /// </summary>
        private DetailBand GetDetailBand(Context context)
        {
            DetailBand band = new DetailBand { Name = "Detail" };

            LoadHeaders(context);
            LoadRows(context, null, 0);
            LoadWeekends(context);
            LoadLinks(context);

            IEnumerable<XRLabel> headers = context.Headers.Select(i => i.Value);
            IEnumerable<XRLabel> cells = context.Rows.SelectMany(i => i.Value.Values);

            // Everything is added to one band, then reordered: planned bars go in front of cells,
            // completed parts in front of planned bars, weekends behind everything, and arrows in
            // front of everything.
            band.Controls.AddRange(headers
                .Concat(context.Weekends)
                .Concat(cells)
                .Concat(context.Periods)
                .Concat(context.PlannedItems.Values)
                .Concat(context.CompletedItems.Values)
                .Concat(context.Links.SelectMany(i => i.Value))
                .ToArray());

            foreach (XRLabel planned in context.PlannedItems.Values)
            {
                planned.BringToFront();
            }

            foreach (XRLabel completed in context.CompletedItems.Values)
            {
                completed.BringToFront();
            }

            foreach (var weekend in context.Weekends)
            {
                weekend.SendToBack();
            }

            foreach (var line in context.Links.SelectMany(i => i.Value))
            {
                line.BringToFront();
            }

            return band;
        }

        /// <summary>
        /// Builds the fixed columns and, when there are items, one date column per period with a
        /// group label above it. Stores them in Headers and Periods and updates HeadersHeight.
        /// </summary>
        private void LoadHeaders(Context context)
        {
            if (context.Headers != null)
            {
                context.Headers.Clear();
            }

            if (context.Periods != null)
            {
                context.Periods.Clear();
            }
            else
            {
                context.Periods = new List<XRLabel>();
            }

            // The fixed columns span x 0 to 456 (name 256 wide, start and end 100 each), all 40
            // tall.
            XRLabel[] headerArray = new XRLabel[]
            {
                new XRLabel
                {
                    LocationFloat = new PointFloat(0, 0),
                    Size = new Size(256, 40),
                    Multiline = false,
                    WordWrap = false,
                    Text = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("Name"),
                    TextAlignment = TextAlignment.MiddleLeft,
                    Borders = BorderSide.Left | BorderSide.Right | BorderSide.Top | BorderSide.Bottom,
                    Padding = new PaddingInfo(2, 2, 0, 0),
                    BackColor = headerColor,
                    Font = new Font(context.Report.Font, FontStyle.Bold)
                },
                new XRLabel
                {
                    LocationFloat = new PointFloat(256, 0),
                    Size = new Size(100, 40),
                    Multiline = false,
                    WordWrap = false,
                    Text = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("*StartDate"),
                    TextAlignment = TextAlignment.MiddleCenter,
                    Borders = BorderSide.Top | BorderSide.Bottom | BorderSide.Right,
                    BackColor = headerColor,
                    Font = new Font(context.Report.Font, FontStyle.Bold)
                },
                new XRLabel
                {
                    LocationFloat = new PointFloat(356, 0),
                    Size = new Size(100, 40),
                    Multiline = false,
                    WordWrap = false,
                    Text = context.Manager.BusinessItem.Portal.Translation.GetTranslationText("*EndDate"),
                    TextAlignment = TextAlignment.MiddleCenter,
                    Borders = BorderSide.Top | BorderSide.Bottom | BorderSide.Right,
                    BackColor = headerColor,
                    Font = new Font(context.Report.Font, FontStyle.Bold)
                }
            };

            // Index keys follow array order; date columns continue the numbering from 3.
            context.Headers = headerArray.Select((item, index) => new { item, index }).ToDictionary(i => i.index, i => i.item);

            // Without items, only the fixed columns are built.
            if (!context.Manager.Items.Any())
            {
                context.RefreshHeadersHeight();
                return;
            }

            int headerIndex = context.Headers.Count;

            KeyValuePair<int, XRLabel> currentHeader = context.Headers.Last();
            // y is the horizontal position of the next date column; it starts at 456, the right
            // edge of the end-date column.
            float y = currentHeader.Value.LocationFloat.X + currentHeader.Value.WidthF;

            // dayGroup is the open group label in the upper row; it stays non-null while further
            // columns join the same group.
            XRLabel dayGroup = null;

            foreach (DateTime date in context.GetRangeOfPeriod())
            {
                if (dayGroup == null)
                {
                    dayGroup = new XRLabel
                    {
                        LocationFloat = new PointFloat(y, 0),
                        Size = new Size(Context.CellWidht, 20),
                        Multiline = false,
                        WordWrap = false,
                        TextAlignment = TextAlignment.MiddleCenter,
                        Borders = BorderSide.Top | BorderSide.Bottom | BorderSide.Right,
                        BackColor = headerColor,
                        Font = new Font(context.Report.Font, FontStyle.Bold)
                    };

                    switch (context.TimeScale)
                    {
                        case TimeScale.Day:
                            // A Day group starts with its first date, in the short date pattern of
                            // the current culture.
                            dayGroup.Text = date.ToString("d");
                            break;
                        case TimeScale.Week:
                            // A Week group is captioned with the abbreviated month name and year
                            // of its first Monday.
                            dayGroup.Text = string.Format("{0} {1}", CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedMonthName(date.Month), date.Year);
                            break;
                        default:
                            throw new ArgumentOutOfRangeException(nameof(TimeScale));
                    }

                    context.Periods.Add(dayGroup);
                }
                else
                {
                    // The separator is added once, when a second column joins the group; the
                    // closing date is appended later.
                    if (context.TimeScale == TimeScale.Day && !dayGroup.Text.EndsWith(" - "))
                    {
                        dayGroup.Text += " - ";
                    }

                    // Each joined column widens the group by one cell.
                    dayGroup.WidthF += Context.CellWidht;
                }

                switch (context.TimeScale)
                {
                    case TimeScale.Day:

                        // Day groups close on a Sunday or on the last day of the range, so each
                        // covers Monday to Sunday except at the edges.
                        if (date.DayOfWeek != DayOfWeek.Sunday && date != context.EndTime.Date)
                        {
                            break;
                        }

                        // A single-column group, for example in a range starting on a Sunday,
                        // never got the separator and keeps just one date.
                        if (dayGroup.Text.EndsWith(" - "))
                        {
                            dayGroup.Text += date.ToString("d");
                        }

                        dayGroup = null;

                        break;

                    case TimeScale.Week:

                        // A Week group closes at the Monday of the week holding the month's last
                        // day. Example: if a month ends on a Wednesday, the Monday two days
                        // earlier closes the group, and the next Monday, in the new month, opens
                        // another.
                        DateTime lastDayOfMonth = new DateTime(date.Year, date.Month, DateTime.DaysInMonth(date.Year, date.Month));
                        DateTime monday = context.GetMonday(lastDayOfMonth);
                        
                        if (date == monday)
                        {
                            dayGroup = null;
                        }

                        break;

                    default:
                        throw new ArgumentOutOfRangeException(nameof(TimeScale));
                }

                // Lower header row: the day number and abbreviated day name. The column's date is
                // kept in Tag for the rows and weekends.
                XRLabel dayHeader = new XRLabel
                {
                    LocationFloat = new PointFloat(y, 20),
                    Size = new Size(Context.CellWidht, 20),
                    Multiline = false,
                    WordWrap = false,
                    Text = date.Day.ToString() + " " + CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedDayName(date.DayOfWeek),
                    TextAlignment = TextAlignment.MiddleCenter,
                    Borders = BorderSide.Right | BorderSide.Bottom,
                    BackColor = headerColor,
                    Font = new Font(context.Report.Font, FontStyle.Bold),
                    Tag = date
                };

                context.Headers.Add(headerIndex, dayHeader);

                headerIndex++;
                // Each period moves the next column right by one cell width.
                y += Context.CellWidht;
            }

            context.RefreshHeadersHeight();
        }

        /// <summary>
        /// Adds pink blocks behind the rows for each Saturday–Sunday run; only Day scale has such
        /// columns. Relies on Headers and Rows already being loaded.
        /// </summary>
        private void LoadWeekends(Context context)
        {
            if (context.Weekends == null)
            {
                context.Weekends = new List<XRLabel>();
            }

            context.Weekends.Clear();

            if (context.TimeScale != TimeScale.Day)
            {
                return;
            }

            XRLabel weekend = null;

            // Only date columns, keys from 3, carry a DateTime in Tag.
            foreach (XRLabel item in context.Headers.Where(i => i.Key > 2).Select(i => i.Value))
            {
                DateTime date = (DateTime)item.Tag;

                if (date.DayOfWeek == DayOfWeek.Saturday || date.DayOfWeek == DayOfWeek.Sunday)
                {
                    if (weekend == null)
                    {
                        // Blocks start at the bottom of the day header, y 40.
                        float locationY = item.LocationF.Y + item.SizeF.Height;
                        // The height spans every loaded row, at 20 pixels each.
                        int height = context.Rows.Count * 20;

                        weekend = new XRLabel
                        {
                            LocationF = new PointF(item.LocationF.X, locationY),
                            SizeF = new SizeF(Context.CellWidht, height),
                            BackColor = weekendColor
                        };

                        context.Weekends.Add(weekend);
                    }
                    else
                    {
                        // A Sunday after a Saturday widens the same block to two cells.
                        weekend.WidthF += Context.CellWidht;
                    }
                    
                    // Sunday ends a block, so a range starting on a Sunday gets a one-cell block,
                    // and a range ending on a Saturday keeps a one-cell block.
                    if (date.DayOfWeek == DayOfWeek.Sunday)
                    {
                        weekend = null;
                    }
                }
            }
        }

        /// <summary>
        /// Adds one row for item and recurses into its children, depth first. When called with
        /// null, it resets the row state and starts from the project item at level 0.
        /// </summary>
        private void LoadRows(Context context, GanttItem item, int level)
        {
            if (item == null)
            {
                if (context.Rows != null)
                {
                    context.Rows.Clear();
                }

                // Each build starts with empty row and bar collections.
                context.Rows = new Dictionary<GanttItem, Dictionary<int, XRLabel>>();

                if (context.PlannedItems != null)
                {
                    context.PlannedItems.Clear();
                }

                context.PlannedItems = new Dictionary<GanttItem, XRLabel>();

                if (context.CompletedItems != null)
                {
                    context.CompletedItems.Clear();
                }

                context.CompletedItems = new Dictionary<GanttItem, XRLabel>();

                if (!context.Manager.Items.Any())
                {
                    return;
                }

                // The tree is rooted at the first Project item; without one, no rows are added.
                item = context.Manager.Items.FirstOrDefault(i => i.Type == GanttItemType.Project);

                if (item == null)
                {
                    return;
                }

                LoadRows(context, item, level);

                return;
            }

            // Rows are stacked 20 pixels apart below the headers in the order they are added, so
            // row positions follow the depth-first walk.
            float y = context.HeadersHeight + (20 * context.Rows.Count);
            // The title indent grows by 10 per level: level 0 gets 2, level 2 gets 22.
            int itemTextLeftPadding = level * 10 + 2;

            var cells = new Dictionary<int, XRLabel>();

            XRLabel planned = null;
            XRLabel completed = null;

            foreach (KeyValuePair<int, XRLabel> header in context.Headers)
            {
                int headerIndex = header.Key;

                switch (headerIndex)
                {
                    case 0:
                        // The title cell is left aligned with the level indent and carries the
                        // table's left border.
                        XRLabel infoCell = GetRow(item, header.Value, y, context.Report.Font, item.Title);
                        infoCell.TextAlignment = TextAlignment.MiddleLeft;
                        infoCell.Borders = BorderSide.Left | BorderSide.Right | BorderSide.Bottom;
                        infoCell.Padding = new PaddingInfo(itemTextLeftPadding, 2, 0, 0);
                        cells.Add(header.Key, infoCell);
                        break;
                    case 1:
                        // A missing date falls back to default(DateTime) and is printed as such.
                        cells.Add(header.Key, GetRow(item, header.Value, y, context.Report.Font, item.StartDate.GetValueOrDefault().ToString("d")));
                        break;
                    case 2:
                        cells.Add(header.Key, GetRow(item, header.Value, y, context.Report.Font, item.EndDate.GetValueOrDefault().ToString("d")));
                        break;
                    default:

                        // Project rows show only their text cells and no bar.
                        if (item.Type == GanttItemType.Project)
                        {
                            break;
                        }

                        DateTime date = (DateTime)header.Value.Tag;
                        DateTime begin = item.StartDate.GetValueOrDefault();
                        DateTime end = item.EndDate.GetValueOrDefault();

                        // Columns outside the item's span stay empty.
                        if (!context.IsInclude(begin, end, date))
                        {
                            break;
                        }

                        if (planned == null)
                        {
                            // The first covered column opens the bar, inset 4 pixels on each side
                            // of the 50 by 20 cell, giving 42 by 12.
                            planned = new XRLabel
                            {
                                LocationFloat = new PointFloat(header.Value.LocationFloat.X + 4, y + 4),
                                SizeF = new SizeF(header.Value.WidthF - 8, header.Value.HeightF - 8),
                                Multiline = false,
                                WordWrap = false,
                                BackColor = end - begin == TimeSpan.Zero ? zeroTaskColor : taskColor
                            };

                            // A subproject is drawn as a transparent bracket: a 7-pixel top
                            // border, with a side border only where its start or end falls inside
                            // the shown range.
                            if (item.Type == GanttItemType.Subproject)
                            {
                                planned.BackColor = Color.Transparent;

                                planned.Borders = BorderSide.Top;

                                if (begin.Date >= context.BeginTime.Date)
                                {
                                    planned.Borders |= BorderSide.Left;
                                }

                                // The right end allows one day past EndTime.
                                if (end.Date <= context.EndTime.Date.AddDays(1))
                                {
                                    planned.Borders |= BorderSide.Right;
                                }

                                planned.BorderWidth = 7;
                            }
                        }
                        else
                        {
                            // Covered columns are consecutive, so each further one adds a full
                            // cell width to the bar.
                            planned.WidthF += header.Value.WidthF;
                        }

                        double percentComplete = item.PercentComplete;

                        if (percentComplete > 0 && item.Type != GanttItemType.Subproject)
                        {
                            // The completed part ends at the fraction of the duration given by
                            // PercentComplete. Example: a 10-day task at 30 percent ends it 3 days
                            // after begin, so in Day scale it covers the first three columns when
                            // begin is at midnight.
                            DateTime endOfCompleted = begin.AddDays((end - begin).TotalDays / 100 * item.PercentComplete);

                            if (context.IsInclude(begin, endOfCompleted, date))
                            {
                                if (completed == null)
                                {
                                    // The progress strip starts at the bar's left edge, 4 pixels
                                    // lower and 4 pixels high, with the bar's current width. It
                                    // widens by one cell for each further covered column.
                                    completed = new XRLabel
                                    {
                                        LocationFloat = new PointFloat(planned.LocationF.X, planned.LocationF.Y + 4),
                                        SizeF = new SizeF(planned.WidthF, planned.HeightF - 8),
                                        Multiline = false,
                                        WordWrap = false,
                                        BackColor = progressTaskColor
                                    };
                                }
                                else
                                {
                                    completed.WidthF += header.Value.WidthF;
                                }
                            }

                        }

                        break;
                }
            }

            // Dictionary.Add throws if an item is reached twice, so the ParentId links among
            // ResourceItems must form a tree.
            context.Rows.Add(item, cells);

            if (planned != null)
            {
                context.PlannedItems.Add(item, planned);
            }

            if (completed != null)
            {
                context.CompletedItems.Add(item, completed);
            }

            // Children are the items whose resource entry, matched by Id, has this item as
            // ParentId, visited in resource Order.
            var childResources = context.Manager.Items
                .SelectMany(info => context.Manager.ResourceItems.Where(i => i.Id == info.Id), (info, resourceItem) => new { info, resourceItem })
                .Where(e => e.resourceItem.ParentId == item.Id)
                .OrderBy(e => e.resourceItem.Order)
                .Select(e => e.info);

            foreach (var childResource in childResources)
            {
                LoadRows(context, childResource, level + 1);
            }
        }
        
        /// <summary>
        /// Builds one text cell at the row's y, aligned with the header's x and width, 20 pixels
        /// high, in the item's type font.
        /// </summary>
        private XRLabel GetRow(GanttItem item, XRLabel header, float y, Font reportFont, string text)
        {
            XRLabel cell = new XRLabel
            {
                LocationFloat = new PointFloat(header.LocationFloat.X, y),
                Size = new Size(header.Width, 20),
                Multiline = false,
                WordWrap = false,
                Font = GetItemFont(item, reportFont),
                Text = text,
                TextAlignment = TextAlignment.MiddleCenter,
                Borders = BorderSide.Right | BorderSide.Bottom
            };

            return cell;
        }

        /// <summary>
        /// Rebuilds the arrows for each dependency whose dependent and parent ids both match items,
        /// using the bars already stored in PlannedItems.
        /// </summary>
        private void LoadLinks(Context context)
        {
            if (context.Links != null)
            {
                context.Links.Clear();
            }

            context.Links = new Dictionary<GanttItem, List<XRControl>>();

            if (!context.Manager.ItemDependencies.Any())
            {
                return;
            }

            // Dependencies whose ids match no item drop out of the join; an id matched by several
            // items yields one pair per match.
            var dependencyList = context.Manager.ItemDependencies
                .SelectMany(dependency => context.Manager.Items.Where(i => i.Id == dependency.DependentId), (dependency, item) => new { dependency, item })
                .SelectMany(e => context.Manager.Items.Where(i => i.Id == e.dependency.ParentId), (e, parent) => new { e.item, parent });

            // The join is materialized first, so it is evaluated only once for the loop.
            foreach (var pair in dependencyList.ToList())
            {
                // Arrows are drawn only when both tasks have a bar in the shown range. Only one
                // arrow list is kept per dependent item, and it holds the arrows from all of its
                // drawn predecessors.
                if (context.PlannedItems.TryGetValue(pair.item, out XRLabel item) && context.PlannedItems.TryGetValue(pair.parent, out XRLabel parent))
                {
                    List<XRControl> line = new List<XRControl>(GetLinkControls(item, parent));

                    if (context.Links.TryGetValue(pair.item, out List<XRControl> existing))
                    {
                        existing.AddRange(line);
                    }
                    else
                    {
                        context.Links.Add(pair.item, line);
                    }
                }
            }
        }

        /// <summary>
        /// Project rows use bold and subproject rows italic, each as a new Font; other items share
        /// the report font itself.
        /// </summary>
        private Font GetItemFont(GanttItem item, Font protoFont)
        {
            switch (item.Type)
            {
                case GanttItemType.Project:
                    return new Font(protoFont, FontStyle.Bold);
                case GanttItemType.Subproject:
                {
                    return new Font(protoFont, FontStyle.Italic);
                }
                default:
                    return protoFont;
            }
        }

        /// <summary>
        /// Draws an arrow from the right middle of the parent bar to the dependent bar. The route
        /// depends on whether the parent row is above, and whether the dependent bar extends past
        /// the first corner. Yields the line and arrow-head controls in drawing order.
        /// </summary>
        private IEnumerable<XRControl> GetLinkControls(XRLabel item, XRLabel parent)
        {
            PointF location = new PointF(parent.LocationF.X + parent.SizeF.Width, parent.LocationF.Y + parent.SizeF.Height / 2);
            // The first segment runs 8 pixels past the dependent bar's left edge when that edge
            // lies to the right; otherwise it is a 20-pixel stub. Example: a parent ending at x
            // 552 and a dependent starting at 604 give a 60-pixel segment.
            SizeF size = new SizeF(item.LocationF.X > location.X ? item.LocationF.X - location.X + 8 : 20, 2);

            yield return new XRLine
            {
                LineDirection = LineDirection.Horizontal,
                LocationF = location,
                SizeF = size,
                LineWidth = 2
            };

            // When the parent row is above, the arrow goes down to the dependent bar.
            if (parent.LocationF.Y < item.LocationF.Y)
            {
                float y = location.Y;

                // The corner sits 2 pixels before the end of the first segment, where the vertical
                // line is placed; in the example, at x 610.
                location = new PointF(location.X + size.Width - 2, y);

                // If the dependent bar reaches past the corner, the line drops straight onto its
                // top.
                if (item.LocationF.X + item.WidthF > location.X)
                {
                    // Stops 4 pixels above the bar; the 10-pixel head is centred on the line end,
                    // so it reaches 1 pixel into the bar.
                    float height = item.LocationF.Y - y - 4;

                    size = new SizeF(2, height);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Vertical,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    location = new PointF(location.X - 4, location.Y + size.Height + 5 - 10);
                    size = new SizeF(10, 10);

                    yield return new XRShape
                    {
                        LocationF = location,
                        SizeF = size,
                        Shape = new ShapePolygon(),
                        Angle = 180,
                        FillColor = Color.Black,
                        Stretch = true
                    };

                }
                else
                {
                    // Otherwise the dependent bar ends left of the corner: the line drops to the
                    // bar's vertical middle, 6 pixels into its 12-pixel height.
                    float height = item.LocationF.Y - y + 6;

                    size = new SizeF(2, height);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Vertical,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    float right = location.X;

                    // The return segment starts 4 pixels right of the dependent bar's end; its
                    // width is the distance back to the corner.
                    location = new PointF(item.LocationF.X + item.WidthF + 4, location.Y + size.Height - 2);

                    size = new SizeF(right - location.X, 2);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Horizontal,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    // The head sits at the left end of that segment.
                    location = new PointF(location.X - 4, location.Y - 3);
                    size = new SizeF(10, 10);

                    yield return new XRShape
                    {
                        LocationF = location,
                        SizeF = size,
                        Shape = new ShapePolygon(),
                        Angle = 90,
                        FillColor = Color.Black,
                        Stretch = true
                    };
                }
            }
            else
            {
                // When the parent row is not above, the vertical line rises from the dependent bar
                // to the parent's middle at the same corner x.
                float x = location.X + size.Width - 2;

                if (item.LocationF.X + item.WidthF > x)
                {
                    // left holds the parent's middle y, the lower end of the vertical line.
                    float left = location.Y;

                    // The line starts 4 pixels below the dependent bar, and the head sits between
                    // the bar's bottom and the line.
                    location = new PointF(x, item.LocationF.Y + item.SizeF.Height + 4);

                    size = new SizeF(2, left - location.Y);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Vertical,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    location = new PointF(location.X - 4, item.LocationF.Y + item.SizeF.Height);
                    size = new SizeF(10, 10);
                    yield return new XRShape
                    {
                        LocationF = location,
                        SizeF = size,
                        Shape = new ShapePolygon(),
                        Angle = 0,
                        FillColor = Color.Black,
                        Stretch = true
                    };
                }
                else
                {
                    float height = location.Y;

                    // Otherwise the line rises only to the dependent bar's middle, 6 pixels above
                    // its bottom. A horizontal segment then joins it to a point 4 pixels right of
                    // the bar's end, where the head is placed.
                    location = new PointF(x, item.LocationF.Y + item.SizeF.Height - 6);

                    size = new SizeF(2, height - location.Y);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Vertical,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    location = new PointF(item.LocationF.X + item.WidthF + 4, location.Y);

                    size = new SizeF(x - location.X, 2);

                    yield return new XRLine
                    {
                        LineDirection = LineDirection.Horizontal,
                        LocationF = location,
                        SizeF = size,
                        LineWidth = 2
                    };

                    location = new PointF(location.X - 4, location.Y - 4);
                    size = new SizeF(10, 10);

                    yield return new XRShape
                    {
                        LocationF = location,
                        SizeF = size,
                        Shape = new ShapePolygon(),
                        Angle = 90,
                        FillColor = Color.Black,
                        Stretch = true
                    };
                }
            }
        }
    }
}
