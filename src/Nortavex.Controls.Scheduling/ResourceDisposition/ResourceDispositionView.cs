/*
 * Shows a resource timeline next to a list of work items that have no slot yet, and lets the user
 * move items between the list and the timeline. Init must run before Model is assigned or OnLoad
 * fires: it sets Config, creates the BindingList behind the cards and wires every handler, and the
 * Model setter, RefreshItem and the drag handlers all read that list back. Assigning Model calls
 * RefreshBindings, which rebuilds the scheduler resources and the cards and then calls
 * RefreshAppointments. RefreshAppointments runs again on every visible interval change and
 * rebuilds scheduler appointments and cached time periods for that interval. Each scheduler
 * resource and appointment carries its ResourceInfo, work item or absence period in RowHandle,
 * which is how the handlers find it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Menu;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.ViewInfo;
using DevExpress.XtraLayout.Utils;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using JetBrains.Annotations;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Style;
using Nortavex.Utils;
using ItemRule = OblaTec.BW2Browser.ItemRuleCache.Rule;
using TriState = Microsoft.VisualBasic.TriState;

namespace Nortavex.Controls.ResourceDisposition
{
    /// <summary>
    /// TResource instances are used as dictionary keys in resourceTimeReasons and are found again
    /// through RowHandle, so the custom draw lookup depends on the equality those types define.
    /// TAppointment instances are shared: the same object is a card row, a model entry and the
    /// RowHandle of its scheduler appointment.
    /// </summary>
    internal class ResourceDispositionView<TResource, TAppointment> : UserControl,
        IResourceDispositionView<TResource, TAppointment>
        where TResource : ResourceInfo
        where TAppointment : AppointmentInfo
    {
        /// <summary>
        /// Its DataSource is the BindingList&lt;TAppointment&gt; created in InitAppointmentCards;
        /// RefreshBindings, RefreshItem and the drag, drop and delete handlers cast it back and use
        /// it without a null check.
        /// </summary>
        private GridControl gcAppointmets;
        private SchedulerControl schedulerControl;
        private SchedulerDataStorage schedulerDataStorage;
        private IContainer components;
        private LayoutView lvAppointments;
        private DevExpress.XtraEditors.SplitContainerControl splitContainerControl;
        private LayoutViewCard layoutViewCard1;
        /// <summary>
        /// Holds the card hit captured on a left press with no modifier keys. It is reset on every
        /// press and after a drag starts, and the hit info itself is the drag payload.
        /// </summary>
        private LayoutViewHitInfo downHitInfo;
        /// <summary>
        /// Stays null until RibbonOnSetMenuProvider gets the inner control of the host ribbon.
        /// While it is null, InitRibbon does nothing and AddAction adds no ribbon link.
        /// </summary>
        [CanBeNull] protected RibbonControl ribbonControl;

        /// <summary>
        /// Configuration
        /// </summary>
        protected ResourceDispositionConfig<TAppointment> Config { get; private set; }

        /// <summary>
        /// AddAction indexes this table with the exact generic type argument, so a type other than
        /// these four keys throws KeyNotFoundException. Both IViewButtonAction and
        /// IViewCalendarAction produce a ViewButtonAction, and the popup menu then tells calendar
        /// actions apart with an IViewCalendarAction test.
        /// </summary>
        private readonly IDictionary<Type, Func<IResourceDispositionAction>> viewActionFactory =
            new Dictionary<Type, Func<IResourceDispositionAction>>
            {
                { typeof(IViewButtonAction), () => new ViewButtonAction() },
                { typeof(IViewDateEditAction), () => new ViewDateEditActoin() },
                { typeof(IViewSpinEditAction), () => new ViewSpinEditAction() },
                { typeof(IViewCalendarAction), () => new ViewButtonAction() },
            };

        /// <summary>
        /// Kept in registration order; PopupMenuShowing inserts one menu entry for each action that
        /// has a PopupAction, starting at the top of the menu.
        /// </summary>
        private readonly ICollection<IViewButtonAction> buttonActions = new List<IViewButtonAction>();

        private RibbonPage homeRibbonPage;
        private RibbonPageGroup viewPageGroup;

        /// <summary>
        /// Back colour of selected time cells. Both selection colours get it, so the selection
        /// shows as one flat colour.
        /// </summary>
        private readonly Color SelectedColor = Color.FromArgb(255, 220, 235, 255);
        /// <summary>
        /// Default back colour of every time cell that no work or holiday period covers.
        /// </summary>
        private readonly Color UndefinedColor = Color.Silver;
        /// <summary>
        /// Paints the day header that contains the current moment and is the second back colour of
        /// the time cell that contains it.
        /// </summary>
        private readonly Color InTimeColor = Color.PaleGreen;
        private readonly Color WorkTimeColor = Color.White;
        private readonly Color HolidayColor = Color.NavajoWhite;

        /// <summary>
        /// Time periods per resource for the visible interval, one day wider on each side.
        /// RefreshAppointments fills it and the time cell painter reads it. It is cleared on every
        /// refresh, so a resource without a TimePeriodProvider has no entry and all its cells stay
        /// UndefinedColor.
        /// </summary>
        private readonly IDictionary<TResource, IDictionary<TimeReasonType, ICollection<TimePeriodInfo>>>
            resourceTimeReasons =
                new Dictionary<TResource, IDictionary<TimeReasonType, ICollection<TimePeriodInfo>>>();

        /// <summary>
        /// Each entry holds the two timeline scale types to show for that setting (upper and lower
        /// row), the image name and the caption translation key. InitRibbon and PopupMenuShowing
        /// both walk this table to build their scale entries.
        /// </summary>
        private readonly IDictionary<TimeScaleType, (Type[], string, string)> timeScales =
            new Dictionary<TimeScaleType, (Type[], string, string)>
            {
                {
                    TimeScaleType.Minutes,
                    (new[]
                        {
                            typeof(TimeScaleDay),
                            typeof(TimeScale15Minutes)
                        },
                        "CrmProjectsTimeline",
                        "15minutes")
                },
                {
                    TimeScaleType.Hour,
                    (new[]
                        {
                            typeof(TimeScaleDay),
                            typeof(TimeScaleHour)
                        },
                        "ClbCalendarDateTime",
                        "Hour")
                },
                {
                    TimeScaleType.Day,
                    (new[]
                        {
                            typeof(TimeScaleWeek),
                            typeof(TimeScaleDay)
                        },
                        "calendar_day",
                        "Day")
                },
                {
                    TimeScaleType.Week,
                    (new[]
                        {
                            typeof(TimeScaleMonth),
                            typeof(TimeScaleWeek)
                        },
                        "calendar_week",
                        "Week")
                },
                {
                    TimeScaleType.Month,
                    (new[]
                        {
                            typeof(TimeScaleYear),
                            typeof(TimeScaleMonth)
                        },
                        "calendar_month",
                        "Month")
                }
            };

        /// <summary>
        /// Filled only by InitRibbon; while empty, the TimeScale getter returns the enum default
        /// and the setter does nothing.
        /// </summary>
        private readonly IDictionary<TimeScaleType, BarButtonItem> timeScaleButtons =
            new Dictionary<TimeScaleType, BarButtonItem>();

        /// <summary>
        /// The host ribbon found in Init. Its OnRefresh event builds the ribbon page, and Dispose
        /// unsubscribes from it.
        /// </summary>
        private IRibbon ribbon;
        private const string CaptionForGotoToday = "Today";
        private const string CaptionForGotoDate = "JumpToDate";

        private const string ImageNameForGotoToday = "ClbAppointmentsToday";
        private const string ImageNameForGotoDate = "ClbAppointmentSelectDay";
        private const string ImageNameForSwitchTimeScalesItem = "ClbCalendarDateTime";
        private ResourceDispositionModel<TResource, TAppointment> model;

        /// <summary>
        /// Used once, in InitAppointmentCards, to style the card view with the configured skin and
        /// back colour.
        /// </summary>
        private readonly IViewStyleManager<LayoutView> viewStyleManager;

        /// <summary>
        /// Only builds the controls. Config, the card data source and all handlers come from Init,
        /// which has to follow before the view is used.
        /// </summary>
        public ResourceDispositionView(IViewStyleManager<LayoutView> viewStyleManager)
        {
            InitializeComponent();

            this.viewStyleManager = viewStyleManager;
        }

        /// <summary>
        /// Gets the view control.
        /// </summary>
        public Control Control => this;

        /// <summary>
        /// Appointment model
        /// </summary>
        public ResourceDispositionModel<TResource, TAppointment> Model
        {
            get => model;
            // Assigning a value that compares equal with == to the current model does nothing, so
            // a changed model instance is not redrawn through this setter; RefreshItem updates
            // single items.
            set
            {
                if (model == value)
                {
                    return;
                }

                model = value;
                // RefreshBindings casts the card DataSource to a BindingList and clears it, so
                // assigning a model before Init has created that list throws.
                RefreshBindings();
            }
        }

        public bool IsHourEnabled
        {
            // Index 5 assumes the timeline scale collection keeps its order and has at least six
            // entries; a different scale set would address another scale or throw.
            get => schedulerControl.TimelineView.Scales[5].Enabled;
            set => schedulerControl.TimelineView.Scales[5].Enabled = value;
        }

        public TimeScaleType TimeScale
        {
            // Returns the key of the first pressed button, or the enum default when no button is
            // down or the ribbon was never built.
            get => timeScaleButtons
                .FirstOrDefault(i => i.Value.Down)
                .Key;
            set
            {
                // Before InitRibbon has run there are no buttons, so setting the scale is silently
                // ignored.
                if (timeScaleButtons.IsEmpty())
                {
                    return;
                }

                // Goes through PerformClick so the button state and the scheduler scales stay in
                // step via SetTimeScale.
                timeScaleButtons[value].PerformClick();
            }
        }

        /// <summary>
        /// Calling Init a second time would attach every scheduler and card handler again, so each
        /// user action would run its callbacks twice.
        /// </summary>
        public virtual void Init(ResourceDispositionConfig<TAppointment> config)
        {
            // Config is set first because InitAppointmentCards reads Config.Skin, Config.BackColor
            // and the translation service.
            Config = config;

            InitAppointmentCards();

            // The ribbon comes from the explorer form when there is one, otherwise from the form
            // host toolbar; the ribbon page itself is built only once OnRefresh fires.
            ribbon = (Config.BusinessItem.Host.GetForm as IExplorerView)?.GetRibbon()
                     ?? ((OblaTec.BW2Browser.Forms.FormHost)Config.BusinessItem.Host.GetFormHost)?.ToolBar as
                         IRibbon;

            if (ribbon != null)
            {
                // The page is not built here; RibbonOnSetMenuProvider builds it lazily when the
                // ribbon reports a refresh.
                ribbon.OnRefresh += RibbonOnSetMenuProvider;
            }

            InitActions();

            // Disable inplace editing.
            schedulerControl.OptionsCustomization.AllowInplaceEditor = UsedAppointmentType.None;
            // Disable multiselection.
            schedulerControl.OptionsCustomization.AllowAppointmentMultiSelect = false;

            schedulerControl.OptionsCustomization.AllowDisplayAppointmentDependencyForm =
                AllowDisplayAppointmentDependencyForm.Never;
            schedulerControl.OptionsCustomization.AllowDisplayAppointmentForm = AllowDisplayAppointmentForm.Never;

            schedulerControl.TimelineView.ShowMoreButtons = false;

            schedulerControl.OptionsView.EnableAnimation = false;
            schedulerControl.OptionsView.ResourceHeaders.RotateCaption = config.RotateResourceHeaderCaption;

            // Replaces the fixed start date set in InitializeComponent, so the timeline opens on
            // the current day.
            schedulerControl.Start = DateTime.Today;

            // Paints cells by resource work and holiday periods; see
            // OnSchedulerControlCustomDrawTimeCell.
            schedulerControl.CustomDrawTimeCell += OnSchedulerControlCustomDrawTimeCell;
            schedulerControl.CustomDrawDayHeader += OnSchedulerControlCustomDrawDayHeader;
            // Subscribed before the status rule handler below, so the item's own Color is applied
            // first and a rule back colour, when present, is written after it.
            schedulerControl.AppointmentViewInfoCustomizing += OnSchedulerControlAppointmentViewInfoCustomizing;
            // Every scroll or scale change clears and reloads all scheduler appointments and
            // queries each resource's TimePeriodProvider again.
            schedulerControl.VisibleIntervalChanged += (s, e) => RefreshAppointments();
            // Resize, drag and delete are allowed only when the matching callback exists and the
            // item itself permits it; absence overlays never qualify because their RowHandle is
            // not TAppointment.
            schedulerControl.AllowAppointmentResize += (s, e) =>
                e.Allow = config.ResizeAppointment != null &&
                          e.Appointment.RowHandle is TAppointment &&
                          ((TAppointment)e.Appointment.RowHandle).ResizeAllowed;
            schedulerControl.AllowAppointmentDrag += (s, e) =>
                e.Allow = config.AssignAppointment != null &&
                          e.Appointment.RowHandle is TAppointment &&
                          ((TAppointment)e.Appointment.RowHandle).DragAndDropAllowed;
            schedulerControl.AllowAppointmentDelete += (s, e) =>
                e.Allow = config.UnassignAppointment != null &&
                          e.Appointment.RowHandle is TAppointment &&
                          ((TAppointment)e.Appointment.RowHandle).DeleteAllowed;
            // Moving between resources depends only on the config flag; whether the item may be
            // dragged at all is decided separately by AllowAppointmentDrag.
            schedulerControl.AllowAppointmentDragBetweenResources += (s, e) =>
                e.Allow = !config.ProhibitResourceChange;
            schedulerControl.AppointmentFlyoutShowing += (s, e) =>
            {
                // Every flyout hides the reminder. Only work items get a new subject; absence
                // overlays keep the subject they were created with.
                e.FlyoutData.ShowReminder = false;

                if (!(e.FlyoutData?.Appointment?.RowHandle is TAppointment appointment))
                {
                    return;
                }

                e.FlyoutData.Subject = GetAppointmentToolTipSubject(appointment);
            };
            // This handler and OnSchedulerControlAppointmentViewInfoCustomizing are both attached;
            // the status rule may override the item colour depending on which runs last.
            schedulerControl.AppointmentViewInfoCustomizing += (s, e) =>
            {
                // Absence overlays carry a TimeAbsencePeriodInfo, so the as cast yields null and
                // they keep their default appearance.
                var appointment = e.ViewInfo?.Appointment.RowHandle as TAppointment;

                if (appointment == null)
                {
                    return;
                }

                // Looks up the portal's grid item rule for the item's StatusId; a status without a
                // rule leaves the appearance as the earlier handler set it.
                ItemRule rule = Config.BusinessItem.Portal.GridItemRules.GetItemRule(appointment.StatusId);

                if (rule == null)
                {
                    return;
                }

                if (!rule.BackColor.IsEmpty)
                {
                    // A rule colour whose RGB is all zero is ignored, so pure black cannot be set
                    // through a rule.
                    if (rule.BackColor.R != 0 || rule.BackColor.G != 0 || rule.BackColor.B != 0)
                    {
                        e.ViewInfo.Appearance.BackColor = rule.BackColor;
                    }
                }

                if (!rule.FontColor.IsEmpty)
                {
                    if (rule.FontColor.R != 0 || rule.FontColor.G != 0 || rule.FontColor.B != 0)
                    {
                        e.ViewInfo.Appearance.ForeColor = rule.FontColor;
                    }
                }

                // Example: Bold True, Italic UseDefault with the current font already italic, and
                // Strikethrough and Underline False give Bold | Italic.
                FontStyle fontStyle = FontStyle.Regular;

                // UseDefault keeps the current font's style bit; True forces it on; any other
                // value leaves it off.
                if (rule.Bold == TriState.True ||
                    rule.Bold == TriState.UseDefault && e.ViewInfo.Appearance.Font.Bold)
                {
                    fontStyle |= FontStyle.Bold;
                }

                if (rule.Italic == TriState.True ||
                    rule.Italic == TriState.UseDefault && e.ViewInfo.Appearance.Font.Italic)
                {
                    fontStyle |= FontStyle.Italic;
                }

                if (rule.Strikethrough == TriState.True ||
                    rule.Strikethrough == TriState.UseDefault && e.ViewInfo.Appearance.Font.Strikeout)
                {
                    fontStyle |= FontStyle.Strikeout;
                }

                if (rule.Underline == TriState.True ||
                    rule.Underline == TriState.UseDefault && e.ViewInfo.Appearance.Font.Underline)
                {
                    fontStyle |= FontStyle.Underline;
                }

                // A new Font is built from the current one with the combined style, so the family
                // and size stay the same.
                e.ViewInfo.Appearance.Font = new Font(e.ViewInfo.Appearance.Font, fontStyle);
            };


            // If we should hide unassigned appointments
            if (config.HideUnassignedAppointments)
            {
                // Only the scheduler panel stays visible; the card list is still filled but not
                // shown.
                splitContainerControl.PanelVisibility = SplitPanelVisibility.Panel2;
            }
        }

        /// <summary>
        /// Applies the item's own Color as back colour; items without a colour and absence overlays
        /// keep the scheduler default.
        /// </summary>
        private void OnSchedulerControlAppointmentViewInfoCustomizing(object sender,
            AppointmentViewInfoCustomizingEventArgs e)
        {
            if (!(e.ViewInfo.Appointment.RowHandle is TAppointment appointment))
            {
                return;
            }

            // If appointnment dont have any color.
            if (!appointment.Color.HasValue)
            {
                return;
            }

            e.ViewInfo.Appearance.BackColor = appointment.Color.Value;
        }

        /// <summary>
        /// Adds the specified action
        /// </summary>
        public void AddAction<TViewAction>(Category category, [CanBeNull] Action<TViewAction> initAction)
            where TViewAction : IViewAction
        {
            // The factory's key is the exact type argument, so TViewAction must be one of the four
            // interfaces in viewActionFactory.
            var action = viewActionFactory[typeof(TViewAction)]();

            // ribbonControl may still be null here when the ribbon page has not been built yet;
            // the action then gets no ribbon link, and InitRibbon does not add it later.
            action.Init(ribbonControl, Config.BusinessItem);
            // The callback gets the typed action so it can set caption, images and callbacks
            // before the item is linked into a group.
            initAction?.Invoke((TViewAction)action);

            if (ribbonControl != null)
            {
                GetPageGroup(category).ItemLinks.Add(action.Item);
            }

            // Only button actions are kept for the scheduler's popup menu; date edit and spin edit
            // actions appear in the ribbon only.
            if (action is IViewButtonAction)
            {
                buttonActions.Add(action as IViewButtonAction);
            }
        }

        /// <summary>
        /// The cast assumes every day header object is a SchedulerNoWrappedHeader; any other type
        /// would throw InvalidCastException.
        /// </summary>
        private void OnSchedulerControlCustomDrawDayHeader(object sender, CustomDrawObjectEventArgs e)
        {
            var header = (SchedulerNoWrappedHeader)e.ObjectInfo;

            DateTime now = DateTime.Now;

            if (header.Interval.Start <= now && now <= header.Interval.End)
            {
                header.Paint.FillRectangle(e.Graphics, InTimeColor, header.Bounds);

                header.Paint.DrawString(e.Cache, header.Caption, header.CaptionAppearance.Font,
                    schedulerControl.Appearance.HeaderCaption.ForeColor, header.TextBounds,
                    header.CaptionAppearance.GetStringFormat());

                header.Paint.DrawRectangle(e.Graphics,
                    new SolidBrush(header.CaptionAppearance.BorderColor), header.Bounds);

                // Handled is set only for the header containing the current moment; all other
                // headers fall back to the scheduler's own painting.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Sets the colours of each timeline cell before the scheduler paints it; e.Handled is
        /// never set, so the scheduler still does the drawing with these colours.
        /// </summary>
        private void OnSchedulerControlCustomDrawTimeCell(object sender, CustomDrawObjectEventArgs e)
        {
            var cell = (SchedulerViewCellBase)e.ObjectInfo;

            cell.SelectionAppearance.BackColor = SelectedColor;
            cell.SelectionAppearance.BackColor2 = SelectedColor;

            // Every cell first gets the undefined colour; only resource cells with a matching work
            // or holiday period are recoloured below.
            cell.Appearance.BackColor = UndefinedColor;

            DateTime now = DateTime.Now;

            if (cell.Interval.Start <= now && now <= cell.Interval.End)
            {
                // Only the cell containing the current moment gets InTimeColor as its second back
                // colour.
                cell.Appearance.BackColor2 = InTimeColor;
            }

            if (cell.HitTestType != SchedulerHitTest.ResourceCell)
            {
                return;
            }

            if (!(cell.Resource?.RowHandle is TResource resource))
            {
                return;
            }

            // Resources whose provider was missing, or that were added after the last
            // RefreshAppointments, have no entry and keep UndefinedColor.
            if (!resourceTimeReasons.TryGetValue(resource, out var reasonsByTypes))
            {
                return;
            }

            if (reasonsByTypes.IsEmpty())
            {
                return;
            }

            // Work time takes priority over holiday: a cell that overlaps both is painted as work
            // time. Overlap is a strict half-open test, so periods that only touch the cell edge
            // do not count.
            if (reasonsByTypes.TryGetValue(TimeReasonType.Work, out var workReasons) &&
                workReasons.Any(i => i.Start < cell.Interval.End && i.End > cell.Interval.Start))
            {
                // Example: for a cell from 09:00 to 10:00, a work period from 08:00 to 09:00 fails
                // because its end 09:00 is not later than the cell start 09:00, while a period
                // from 09:30 to 11:00 matches and paints the cell white.
                cell.Appearance.BackColor = WorkTimeColor;

                return;
            }

            if (reasonsByTypes.TryGetValue(TimeReasonType.Holiday, out var holidayReasons) &&
                holidayReasons.Any(i => i.Start < cell.Interval.End && i.End > cell.Interval.Start))
            {
                // Reached only when no work period overlaps the cell; a cell with neither kind of
                // period keeps UndefinedColor.
                cell.Appearance.BackColor = HolidayColor;

                return;
            }
        }

        /// <summary>
        /// The View category always maps to the group built in InitRibbon. Other categories are
        /// found by their enum name on the home page; a missing group is created with the
        /// translated caption and inserted at index 0, so each new category appears before the ones
        /// created earlier and before View.
        /// </summary>
        private RibbonPageGroup GetPageGroup(Category category)
        {
            if (category == Category.View)
            {
                return viewPageGroup;
            }

            var categoryCaption = category.ToString();

            RibbonPageGroup result = homeRibbonPage.Groups[categoryCaption];

            if (result == null)
            {
                result = new RibbonPageGroup(Config.BusinessItem.Portal.Translation.GetTranslationText(categoryCaption))
                {
                    Name = categoryCaption
                };

                homeRibbonPage.Groups.Insert(0, result);
            }

            return result;
        }

        /// <summary>
        /// Sets up the card list from GetAppointmentColumns and GetSortFieldName, then creates the
        /// BindingList that all later code reads as the card data source.
        /// </summary>
        private void InitAppointmentCards()
        {
            viewStyleManager.Init(Config.Skin, Config.BackColor);
            viewStyleManager.ApplyStyle(lvAppointments);

            lvAppointments.OptionsView.AllowHotTrackFields = false;

            lvAppointments.BeginUpdate();

            try
            {
                foreach (var columnParams in GetAppointmentColumns())
                {
                    // Columns are bound by field name, so each key must name a property of
                    // TAppointment for the card to show a value.
                    LayoutViewColumn column = lvAppointments.Columns.AddField(columnParams.Key);
                    column.Caption =
                        Config.BusinessItem.Portal.Translation.GetTranslationText(columnParams.Value.Caption);
                    // Visibility is inverted: columns flagged Visible are hidden on the card and
                    // the others are shown.
                    column.LayoutViewField.Visibility =
                        columnParams.Value.Visible ? LayoutVisibility.Never : LayoutVisibility.Always;
                    column.OptionsFilter.AllowFilter = false;
                    column.OptionsColumn.AllowSort = DefaultBoolean.False;

                    if (!columnParams.Value.Format.IsEmpty())
                    {
                        column.DisplayFormat.FormatString = columnParams.Value.Format;
                    }
                }

                var sortFieldName = GetSortFieldName();
                // The sort field is added as a hidden column only if no shown column already uses
                // that name.
                if (!sortFieldName.IsEmpty() && lvAppointments.Columns[sortFieldName] == null)
                {
                    // With the default Created field this adds a hidden column that sorts cards in
                    // ascending creation order; an override returning an empty string turns the
                    // sort off.
                    var column = lvAppointments.Columns.AddField(sortFieldName);
                    column.LayoutViewField.Visibility = LayoutVisibility.Never;
                    column.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                }

                // Format placeholders refer to card caption arguments of the layout view, not to
                // the columns declared above.
                lvAppointments.CardCaptionFormat = "{2}: {3}";
                // Replaces the minimum card size set in InitializeComponent with the one from
                // GetCardSize.
                lvAppointments.CardMinSize = GetCardSize();

                // A fresh empty list; RefreshBindings and RefreshItem fill it once a model is
                // assigned.
                gcAppointmets.DataSource = new BindingList<TAppointment>();
            }
            finally
            {
                lvAppointments.EndUpdate();
            }
        }

        /// <summary>
        /// Returns the translated caption of a column added in InitAppointmentCards; a field that
        /// was never added throws ArgumentOutOfRangeException.
        /// </summary>
        protected string GetColumnCaption(string fieldName)
        {
            var column = lvAppointments.Columns[fieldName];

            if (column == null)
            {
                throw new ArgumentOutOfRangeException(nameof(fieldName));
            }

            return column.Caption;
        }

        /// <summary>
        /// Keys are TAppointment property names. Caption is a translation key, Format a display
        /// format string applied only when not empty, and Visible is used inverted. With these
        /// defaults Code and Name get LayoutVisibility.Never, and WorkHours and ResourceCode,
        /// captioned Resource, are shown.
        /// </summary>
        protected virtual IDictionary<string, (string Caption, string Format, bool Visible)> GetAppointmentColumns()
        {
            return new Dictionary<string, (string Caption, string Format, bool Visible)>
            {
                { "Code", ("Code", null, true) },
                { "Name", ("Name", null, true) },
                { "WorkHours", ("WorkHours", null, false) },
                { "ResourceCode", ("Resource", null, false) },
            };
        }

        /// <summary>
        /// Field used for the hidden ascending sort column; an empty result adds no sort column.
        /// </summary>
        protected virtual string GetSortFieldName()
        {
            return "Created";
        }

        /// <summary>
        /// Flyout subject; by default the same text as the scheduler appointment subject.
        /// </summary>
        protected virtual string GetAppointmentToolTipSubject(TAppointment appointment)
        {
            return GetAppointmentSubject(appointment);
        }

        /// <summary>
        /// Subject of the scheduler appointment built in AddAppointment, for example Code P7 and
        /// Name Install give "P7: Install".
        /// </summary>
        protected virtual string GetAppointmentSubject(TAppointment appointment)
        {
            return appointment.Code + ": " + appointment.Name;
        }

        /// <summary>
        /// Minimum card size in pixels, applied in InitAppointmentCards.
        /// </summary>
        protected virtual Size GetCardSize()
        {
            return new Size(250, 130);
        }

        /// <summary>
        /// Builds a fresh home page with a View group, Today and Jump to date buttons and one check
        /// button per time scale. RibbonOnSetMenuProvider calls it each time the page is no longer
        /// in the ribbon; Dispose removes only the page that is current at that time.
        /// </summary>
        protected virtual void InitRibbon()
        {
            if (ribbonControl == null)
            {
                return;
            }

            homeRibbonPage = new DevExpress.XtraBars.Ribbon.RibbonPage();
            viewPageGroup = new DevExpress.XtraBars.Ribbon.RibbonPageGroup();
            ribbonControl.Pages.Add(homeRibbonPage);
            homeRibbonPage.Groups.Add(viewPageGroup);

            homeRibbonPage.Name = "homeRibbonPage";
            viewPageGroup.Name = "viewPageGroup";
            viewPageGroup.Text = Config.BusinessItem.Portal.Translation.GetTranslationText("View");

            var gotoButton = new BarButtonItem();
            gotoButton.Caption = Config.BusinessItem.Portal.Translation.GetTranslationText(CaptionForGotoToday);
            gotoButton.ImageOptions.LargeImage =
                Config.BusinessItem.Portal.Images.GetImage(ImageNameForGotoToday, new Size(32, 32));
            // Jumps to the current date and time, not to midnight of today.
            gotoButton.ItemClick += (s, e) => schedulerControl.GoToDate(DateTime.Now);
            ribbonControl.Items.Add(gotoButton);
            viewPageGroup.ItemLinks.Add(gotoButton);

            var gotoDateButton = new BarButtonItem();
            gotoDateButton.Caption = Config.BusinessItem.Portal.Translation.GetTranslationText(CaptionForGotoDate);
            gotoDateButton.ImageOptions.LargeImage =
                Config.BusinessItem.Portal.Images.GetImage(ImageNameForGotoDate, new Size(32, 32));
            gotoDateButton.ItemClick += (s, e) => GotoDate();
            ribbonControl.Items.Add(gotoDateButton);
            viewPageGroup.ItemLinks.Add(gotoDateButton);

            // Buttons of a page that a refresh removed are replaced.
            timeScaleButtons.Clear();
            foreach (var scale in timeScales)
            {
                // All scale buttons share GroupIndex 1 so exactly one stays pressed; Day starts
                // pressed.
                var timeScaleSwitchButton = new BarButtonItem
                {
                    ButtonStyle = BarButtonStyle.Check,
                    GroupIndex = 1,
                    Caption = Config.BusinessItem.Portal.Translation.GetTranslationText(scale.Value.Item3),
                    Down = scale.Key == TimeScaleType.Day
                };

                // Each loop pass has its own scale variable, so every button passes its own key to
                // SetTimeScale. Setting Down above only marks the button; the scheduler scales
                // change only through this click handler.
                timeScaleSwitchButton.ItemClick += (s, e) => { SetTimeScale(scale.Key); };

                timeScaleSwitchButton.ImageOptions.LargeImage =
                    Config.BusinessItem.Portal.Images.GetImage(scale.Value.Item2, new Size(32, 32));
                ribbonControl.Items.Add(timeScaleSwitchButton);
                // Minutes is the first scale in the table, so a separator starts the scale
                // buttons.
                viewPageGroup.ItemLinks.Add(timeScaleSwitchButton).BeginGroup = scale.Key == TimeScaleType.Minutes;

                timeScaleButtons.Add(scale.Key, timeScaleSwitchButton);
            }

            // Runs after the buttons exist, so the config can pick the starting scale, for example
            // by setting TimeScale, which would be ignored before this point.
            Config.AssignTimeScale?.Invoke();
        }

        /// <summary>
        /// Asks for a date through the portal input dialog, offering today and allowing the full
        /// DateTime range.
        /// </summary>
        private void GotoDate()
        {
            DateTime date = OblaTec.BW2Browser.Application.InputDate(Config.BusinessItem, "Date", DateTime.Today, DateTime.MinValue,
                DateTime.MaxValue,
                "Date", "msgbox2");

            // MinValue is treated as a cancelled input, so that date can never be jumped to.
            if (date == DateTime.MinValue)
            {
                return;
            }

            schedulerControl.GoToDate(date);
        }

        /// <summary>
        /// Wires the card drag source, the scheduler drop target and the scheduler's delete, move,
        /// resize, double click and popup menu events to the config callbacks. Each callback runs
        /// inside ExecuteAsInteractive.
        /// </summary>
        private void InitActions()
        {
            lvAppointments.MouseDown += (s,
                e) =>
            {
                var layoutView = s as LayoutView;

                downHitInfo = null;
                // Hit info is calculated before the modifier key test, but it is stored only for a
                // plain left press on a card.
                var hitInfo = layoutView.CalcHitInfo(new Point(e.X, e.Y));

                // Holding any modifier key suppresses dragging a card.
                if (Control.ModifierKeys != Keys.None)
                {
                    return;
                }

                if (e.Button == MouseButtons.Left && hitInfo.InCard)
                {
                    downHitInfo = hitInfo;
                }
            };

            lvAppointments.MouseMove += (s,
                e) =>
            {
                var layoutView = s as LayoutView;

                if (e.Button == MouseButtons.Left && downHitInfo != null)
                {
                    // A drag starts only after the pointer leaves a system drag-size box centred
                    // on the press point, so plain clicks do not start drag and drop.
                    Size dragSize = SystemInformation.DragSize;
                    // Example: with a 4 by 4 drag size and a press at (100, 50), the box spans 98
                    // to 101 horizontally and 48 to 51 vertically, and moving to x 102 starts the
                    // drag.
                    Rectangle dragRect = new Rectangle(
                        new Point(downHitInfo.HitPoint.X - dragSize.Width / 2,
                            downHitInfo.HitPoint.Y - dragSize.Height / 2), dragSize);

                    if (!dragRect.Contains(new Point(e.X, e.Y)))
                    {
                        // The hit info itself is the drag payload; DragDrop reads it back by its
                        // type.
                        layoutView.GridControl.DoDragDrop(downHitInfo, DragDropEffects.All);
                        downHitInfo = null;
                    }
                }
            };

            lvAppointments.DoubleClick += async (s, e) =>
            {
                // Without an open callback, double clicking a card does nothing.
                if (Config.OpenAppointmentAction == null)
                {
                    return;
                }

                var layoutView = s as LayoutView;

                var eventInfo = e as DXMouseEventArgs;
                var hitInfo = layoutView.CalcHitInfo(eventInfo.Location);

                if (!hitInfo.InCard)
                {
                    return;
                }

                // The card row under the pointer; its Id is passed to OpenAppointmentAction.
                var appointment = layoutView.GetRow(hitInfo.RowHandle) as TAppointment;

                await Config.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i =>
                {
                    await Config.OpenAppointmentAction(i, appointment.Id);
                });
            };

            // setup drag and drop appearance
            schedulerControl.OptionsDragDrop.DragDropMode = DragDropMode.Manual;
            schedulerControl.DragOver += (sender, e) =>
            {
                // None is set first, so any early return refuses the drop. The data type is not
                // checked here, so any dragged data shows the Move effect over a resource cell;
                // DragDrop then accepts only LayoutViewHitInfo.
                e.Effect = DragDropEffects.None;

                if (e.Data == null)
                {
                    return;
                }

                var control = sender as SchedulerControl;

                // The drag event reports screen coordinates, so they are turned into client
                // coordinates before the timeline hit test.
                var hitInfo = control.TimelineView.CalcHitInfo(control.PointToClient(new Point(e.X, e.Y)), true);

                // Dropping is allowed only over a resource cell of the timeline.
                if (hitInfo.HitTest != SchedulerHitTest.ResourceCell)
                {
                    return;
                }

                e.Effect = DragDropEffects.Move;
            };

            // enable drag and drop
            schedulerControl.DragDrop += (sender, e) =>
            {
                // Without an assign callback a dropped card is ignored and the item is left
                // unchanged.
                if (Config.AssignAppointment == null)
                {
                    return;
                }

                if (!(e.Data.GetData(typeof(LayoutViewHitInfo)) is LayoutViewHitInfo dragLayoutViewHitInfo))
                {
                    return;
                }

                // The hit info from the card's MouseMove names the card view and row, so the
                // dragged item is read from there.
                var dragAppointment = dragLayoutViewHitInfo.View.GetRow(dragLayoutViewHitInfo.RowHandle) as TAppointment;

                // Draw appointment in the target view.
                var control = sender as SchedulerControl;

                var timelineHitInfo =
                    control.TimelineView.CalcHitInfo(control.PointToClient(new Point(e.X, e.Y)), true).ViewInfo;

                // The drop target cell gives both the resource, through its RowHandle, and the new
                // start, the start of that cell.
                var timelineResource = timelineHitInfo.Resource.RowHandle as TResource;

                // The item is changed before the assign callback runs, so if it throws the card
                // keeps the new resource and start.
                dragAppointment.Resource = timelineResource;
                dragAppointment.Start = timelineHitInfo.Interval.Start;

                // Cancel stays true unless the callback returns normally; on an exception no
                // scheduler appointment is created and the card is not removed.
                bool cancel = true;

                // Only a normal return from AssignAppointment clears cancel and lets the card move
                // onto the timeline.
                Config.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
                {
                    try
                    {
                        Config.AssignAppointment(i, dragAppointment);
                        cancel = false;
                    }
                    catch
                    {
                        throw;
                    }
                });

                if (cancel)
                {
                    return;
                }

                // Both controls are frozen so the new scheduler appointment and the card removal
                // appear in one repaint.
                schedulerControl.BeginUpdate();
                lvAppointments.BeginUpdate();

                try
                {
                    // The scheduler appointment uses the item's current duration; the start comes
                    // from the drop cell.
                    AddAppointment(dragAppointment);

                    // Remove appointment from card view.
                    (gcAppointmets.DataSource as BindingList<TAppointment>).Remove(dragAppointment);
                }
                finally
                {
                    lvAppointments.Refresh();
                    lvAppointments.EndUpdate();
                    schedulerControl.EndUpdate();
                }
            };

            // Enable deletion
            schedulerDataStorage.AppointmentDeleting += (s, e) =>
            {
                // With no unassign callback the scheduler deletion is cancelled and the item stays
                // scheduled.
                if (Config.UnassignAppointment == null)
                {
                    e.Cancel = true;
                    return;
                }

                // AllowAppointmentDelete already refuses absence overlays, so the RowHandle is
                // expected to be a work item here.
                var appointment = e.Object.RowHandle as TAppointment;

                // Start is cleared and open items go back onto the card list before the unassign
                // callback runs, so this happens even if it throws.
                appointment.Start = null;

                // Closed items are only unscheduled; they do not return to the card list.
                if (!appointment.IsClosed)
                {
                    (gcAppointmets.DataSource as BindingList<TAppointment>).Add(appointment);
                }

                Config.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
                {
                    e.Cancel = true;
                    // The storage deletion is always cancelled: on success Cancel is false only
                    // after the unassign ran, otherwise the removal stays suppressed.
                    e.Cancel = !TryExecute(() => Config.UnassignAppointment(i, appointment));
                });
            };

            // Drag appointment from one resource to another
            schedulerControl.AppointmentDrop += (s, e) =>
            {
                // Without an assign callback, moving an appointment on the timeline is refused.
                if (Config.AssignAppointment == null)
                {
                    e.Allow = false;
                    return;
                }

                // AllowAppointmentDrag refuses absence overlays, so only work items reach this
                // handler.
                var appointment = e.EditedAppointment.RowHandle as TAppointment;
                var hitResource = e.HitResource.RowHandle as TResource;

                // The item takes the target resource and the new start before the callback runs,
                // so the callback sees the moved values.
                appointment.Resource = hitResource;
                appointment.Start = e.EditedAppointment.Start;

                Config.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
                {
                    e.Allow = false;
                    // Allow is cleared first so it stays false if the callback throws before the
                    // assignment completes.
                    e.Allow = TryExecute(() => Config.AssignAppointment(i, appointment));
                });

                // Start and duration are copied back from the item so any change the callback made
                // to them is shown.
                e.EditedAppointment.Start = appointment.Start.Value;
                // Start.Value throws if the callback set Start to null.
                e.EditedAppointment.Duration = appointment.Duration;
            };

            // Resize appointment
            schedulerControl.AppointmentResized += (s, e) =>
            {
                // Without a resize callback the resize is refused and marked handled, so the
                // scheduler does not apply it.
                if (Config.ResizeAppointment == null)
                {
                    e.Allow = false;
                    e.Handled = true;
                    return;
                }

                var appointment = e.EditedAppointment.RowHandle as TAppointment;
                // The item takes the scheduler's new start and duration before ResizeAppointment
                // runs; afterwards the values are copied back from the item, the same way
                // AppointmentDrop does.
                appointment.Start = e.EditedAppointment.Start;
                appointment.Duration = e.EditedAppointment.Duration;
                e.Handled = true;

                var resource = appointment.Resource as TResource;
                // Work periods are looked up here but are not used further in this handler.
                resourceTimeReasons.TryGetValue(resource, out var reasonsByTypes);

                ICollection<TimePeriodInfo> workReasons = null;
                if (reasonsByTypes != null)
                {
                    reasonsByTypes.TryGetValue(TimeReasonType.Work, out workReasons);
                }

                Config.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
                {
                    e.Allow = false;
                    // Allow becomes true only when ResizeAppointment returns normally.
                    e.Allow = TryExecute(() => Config.ResizeAppointment(i, appointment));
                });

                e.EditedAppointment.Start = appointment.Start.Value;
                e.EditedAppointment.Duration = appointment.Duration;
            };

            schedulerControl.DoubleClick += async (s, e) =>
            {
                if (Config.OpenAppointmentAction == null)
                {
                    return;
                }

                // The pointer position is read when the handler runs and turned into client
                // coordinates, because the handler's event arguments carry no location.
                var pos = System.Windows.Forms.Control.MousePosition;
                var relativePos = schedulerControl.PointToClient(pos);
                var hitInfo = schedulerControl.TimelineView.CalcHitInfo(relativePos, false);

                // Only a double click on an appointment's content opens it; empty cells and
                // headers do nothing.
                if (hitInfo.HitTest != SchedulerHitTest.AppointmentContent)
                {
                    return;
                }

                var hitAppointment = ((AppointmentViewInfo)hitInfo.ViewInfo).Appointment;
                // Besides work items, absence overlays can be opened as well, using the period's
                // Id.
                var appointmentId = hitAppointment.RowHandle is TAppointment hitProject
                    ? hitProject.Id
                    : (hitAppointment.RowHandle as TimeAbsencePeriodInfo).Id;

                await Config.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i =>
                {
                    // Both work items and absence overlays open through the same callback; only
                    // the Id source differs.
                    await Config.OpenAppointmentAction(i, appointmentId);
                });
            };

            // Strips the scheduler's built-in create, open, clipboard, navigation and delete
            // entries, puts Today, Jump to date and the scale check items where Switch time scales
            // stood, and then puts the button actions at the very top.
            schedulerControl.PopupMenuShowing += (s, e) =>
            {
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.InsertAppointment);
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.OpenAppointment);

                e.Menu.RemoveMenuItem(SchedulerMenuItemId.Copy);
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.Cut);
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.Paste);

                e.Menu.RemoveMenuItem(SchedulerMenuItemId.GoTomorrow);
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.GoToDay);

                e.Menu.RemoveMenuItem(SchedulerMenuItemId.Delete);
                e.Menu.RemoveMenuItem(SchedulerMenuItemId.GotoDate);


                // Index for inserting new menu entries
                var insertIdx = 0;
                var switchTimeScaleItem = e.Menu.GetMenuItemById(SchedulerMenuItemId.SwitchTimeScales);

                if (switchTimeScaleItem != null)
                {
                    // The position is taken before removal, so the new entries take the removed
                    // item's place. Example: if Switch time scales stood at index 3, Today goes to
                    // 3, Jump to date to 4 and the five scales to 5 through 9.
                    insertIdx = e.Menu.Items.IndexOf(switchTimeScaleItem);
                    e.Menu.RemoveMenuItem(SchedulerMenuItemId.SwitchTimeScales);

                    var gotoTodayItem = new SchedulerMenuItem(
                        Config.BusinessItem.Portal.Translation.GetTranslationText(CaptionForGotoToday),
                        (sender, args) => schedulerControl.GoToDate(DateTime.Now),
                        (Image)Config.BusinessItem.Portal.Images.GetImage(ImageNameForGotoToday, new Size(16, 16)));

                    e.Menu.Items.Insert(insertIdx, gotoTodayItem);
                    insertIdx++;

                    var gotoDateItem = new SchedulerMenuItem(
                        Config.BusinessItem.Portal.Translation.GetTranslationText(CaptionForGotoDate),
                        (sender, args) => GotoDate(),
                        (Image)Config.BusinessItem.Portal.Images.GetImage(ImageNameForGotoDate, new Size(16, 16)));

                    e.Menu.Items.Insert(insertIdx, gotoDateItem);
                    insertIdx++;

                    foreach (var scale in timeScales)
                    {
                        // The check state mirrors the ribbon button, and clicking goes through
                        // PerformClick so the ribbon buttons and the scheduler scales stay in
                        // step.
                        var switchScaleItem = new DXMenuCheckItem(Config.BusinessItem.Portal.Translation
                                .GetTranslationText(scale.Value.Item3),
                            timeScaleButtons[scale.Key].Down,
                            (Image)Config.BusinessItem.Portal.Images.GetImage(scale.Value.Item2, new Size(16, 16)),
                            (sender, args) => timeScaleButtons[scale.Key].PerformClick())
                        {
                            BeginGroup = scale.Key == TimeScaleType.Minutes
                        };

                        e.Menu.Items.Insert(insertIdx, switchScaleItem);
                        insertIdx++;
                    }
                }

                // Button actions are inserted at the top of the menu, ahead of all other entries.
                insertIdx = 0;

                foreach (var buttonAction in buttonActions)
                {
                    if (buttonAction.PopupAction == null)
                    {
                        continue;
                    }

                    // Null for plain button actions; only calendar actions get the selected
                    // resource and interval.
                    var calendarAction = buttonAction as IViewCalendarAction;

                    var schedulerMenuItem = new SchedulerMenuItem(buttonAction.Caption,
                        async (sender, args) =>
                        {
                            // Calendar actions get the selected resource and interval; other
                            // actions run their plain Action.
                            if (calendarAction != null && calendarAction.CalendarAction != null)
                            {
                                await Config.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async interactive =>
                                {
                                    // The selected resource Id is converted with Convert.ToInt64,
                                    // and the selected interval becomes a DateTimeInterval with
                                    // the same start and end.
                                    await calendarAction.CalendarAction(
                                        interactive,
                                        Convert.ToInt64(schedulerControl.SelectedResource.Id),
                                        new DateTimeInterval(
                                            schedulerControl.SelectedInterval.Start,
                                            schedulerControl.SelectedInterval.End));
                                });

                                return;
                            }

                            if (buttonAction.Action == null)
                            {
                                return;
                            }

                            await Config.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(buttonAction.Action);
                        },
                        buttonAction.Image)
                    {
                        ImageOptions = { LargeImage = buttonAction.LargeImage },
                        BeginGroup = buttonAction.PopupAction.BeginGroup
                    };

                    // Enabled is evaluated each time the menu updates. Non-calendar actions, and
                    // calendar actions without an enabled callback, are always enabled; a selected
                    // resource Id that is not a boxed long is passed as 0.
                    schedulerMenuItem.Update += (sender, args) =>
                        schedulerMenuItem.Enabled = calendarAction == null ||
                                                    calendarAction.CalendarActionEnabled == null ||
                                                    calendarAction.CalendarActionEnabled(
                                                        schedulerControl.SelectedResource.Id is long selectedResourceId
                                                            ? Convert.ToInt64(selectedResourceId)
                                                            : 0,
                                                        new DateTimeInterval(
                                                            schedulerControl.SelectedInterval.Start,
                                                            schedulerControl.SelectedInterval.End));


                    // Insertion starts at index 0 and moves up by one, so the actions keep their
                    // registration order above all other entries.
                    e.Menu.Items.Insert(insertIdx, schedulerMenuItem);
                    insertIdx++;
                }
            };
        }

        /// <summary>
        /// Any exception from the action propagates; false is never returned.
        /// </summary>
        private bool TryExecute(Action action)
        {
            // Callers use the result only to turn a normal return into Allow = true or Cancel =
            // false.
            action.Invoke();
            return true;
        }

        /// <summary>
        /// Creates a split container with the card grid on the left and a scheduler on the right.
        /// The scheduler shows only the timeline view grouped by resource, 15 resources per page,
        /// with appointment creation and reminders turned off.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.splitContainerControl = new DevExpress.XtraEditors.SplitContainerControl();
            this.gcAppointmets = new DevExpress.XtraGrid.GridControl();
            this.lvAppointments = new DevExpress.XtraGrid.Views.Layout.LayoutView();
            this.layoutViewCard1 = new DevExpress.XtraGrid.Views.Layout.LayoutViewCard();
            this.schedulerControl = new DevExpress.XtraScheduler.SchedulerControl();
            this.schedulerDataStorage = new DevExpress.XtraScheduler.SchedulerDataStorage(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerControl)).BeginInit();
            this.splitContainerControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gcAppointmets)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lvAppointments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutViewCard1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerControl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerDataStorage)).BeginInit();
            this.SuspendLayout();
            // 
            // splitContainerControl
            // 
            this.splitContainerControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainerControl.Location = new System.Drawing.Point(0, 116);
            this.splitContainerControl.Name = "splitContainerControl";
            // 
            // splitContainerControl.Panel1
            // 
            this.splitContainerControl.Panel1.Controls.Add(this.gcAppointmets);
            this.splitContainerControl.Panel1.Text = "Panel1";
            // 
            // splitContainerControl.Panel2
            // 
            this.splitContainerControl.Panel2.Controls.Add(this.schedulerControl);
            this.splitContainerControl.Panel2.Text = "Panel2";
            this.splitContainerControl.Size = new System.Drawing.Size(1064, 412);
            this.splitContainerControl.SplitterPosition = 360;
            this.splitContainerControl.TabIndex = 0;
            // 
            // gcAppointmets
            // 
            this.gcAppointmets.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gcAppointmets.Location = new System.Drawing.Point(0, 0);
            this.gcAppointmets.MainView = this.lvAppointments;
            this.gcAppointmets.Name = "gcAppointmets";
            this.gcAppointmets.Size = new System.Drawing.Size(342, 412);
            this.gcAppointmets.TabIndex = 0;
            this.gcAppointmets.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.lvAppointments});
            // 
            // lvAppointments
            // 
            this.lvAppointments.CardMinSize = new System.Drawing.Size(236, 119);
            this.lvAppointments.GridControl = this.gcAppointmets;
            this.lvAppointments.Name = "lvAppointments";
            this.lvAppointments.OptionsBehavior.AutoPopulateColumns = false;
            this.lvAppointments.OptionsBehavior.Editable = false;
            this.lvAppointments.OptionsFilter.AllowColumnMRUFilterList = false;
            this.lvAppointments.OptionsFind.AlwaysVisible = true;
            this.lvAppointments.OptionsView.ShowHeaderPanel = false;
            this.lvAppointments.OptionsView.ViewMode = DevExpress.XtraGrid.Views.Layout.LayoutViewMode.MultiColumn;
            this.lvAppointments.TemplateCard = this.layoutViewCard1;
            // 
            // layoutViewCard1
            // 
            this.layoutViewCard1.CustomizationFormText = "TemplateCard";
            this.layoutViewCard1.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText;
            this.layoutViewCard1.Name = "layoutViewCard1";
            this.layoutViewCard1.OptionsItemText.TextToControlDistance = 5;
            this.layoutViewCard1.Text = "TemplateCard";
            // 
            // schedulerControl
            // 
            this.schedulerControl.ActiveViewType = DevExpress.XtraScheduler.SchedulerViewType.Timeline;
            this.schedulerControl.DataStorage = this.schedulerDataStorage;
            this.schedulerControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.schedulerControl.GroupType = DevExpress.XtraScheduler.SchedulerGroupType.Resource;
            this.schedulerControl.Location = new System.Drawing.Point(0, 0);
            this.schedulerControl.Name = "schedulerControl";
            this.schedulerControl.OptionsBehavior.ShowRemindersForm = false;
            this.schedulerControl.OptionsCustomization.AllowAppointmentCreate = DevExpress.XtraScheduler.UsedAppointmentType.None;
            this.schedulerControl.OptionsCustomization.AllowAppointmentDelete = DevExpress.XtraScheduler.UsedAppointmentType.All;
            this.schedulerControl.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.All;
            this.schedulerControl.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.All;
            this.schedulerControl.OptionsCustomization.AllowAppointmentDragBetweenResources = DevExpress.XtraScheduler.UsedAppointmentType.All;
            this.schedulerControl.OptionsFlyout.SubjectAutoHeight = true;
            this.schedulerControl.Size = new System.Drawing.Size(717, 412);
            this.schedulerControl.Start = new System.DateTime(2019, 6, 26, 0, 0, 0, 0);
            this.schedulerControl.TabIndex = 0;
            this.schedulerControl.Text = "schedulerControl1";
            this.schedulerControl.Views.AgendaView.Enabled = false;
            this.schedulerControl.Views.DayView.Enabled = false;
            this.schedulerControl.Views.GanttView.Enabled = false;
            this.schedulerControl.Views.MonthView.Enabled = false;
            this.schedulerControl.Views.TimelineView.AppointmentDisplayOptions.ShowReminder = false;
            this.schedulerControl.Views.TimelineView.CellsAutoHeightOptions.Enabled = true;
            this.schedulerControl.Views.TimelineView.CellsAutoHeightOptions.MinHeight = 20;
            this.schedulerControl.Views.TimelineView.ResourcesPerPage = 15;
            this.schedulerControl.Views.WeekView.Enabled = false;
            this.schedulerControl.Views.WorkWeekView.Enabled = false;
            // 
            // schedulerDataStorage
            // 
            this.schedulerDataStorage.AppointmentDependencies.AutoReload = false;
            this.schedulerDataStorage.EnableReminders = false;
            // 
            // ResourceDispositionView
            // 
            this.Controls.Add(this.splitContainerControl);
            this.Name = "ResourceDispositionView";
            this.Size = new System.Drawing.Size(1064, 528);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerControl)).EndInit();
            this.splitContainerControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gcAppointmets)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lvAppointments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layoutViewCard1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerControl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerDataStorage)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Replaces or removes a single appointment in the model
        /// </summary>
        /// <param name="id">Unique identifier of appintment</param>
        /// <param name="appointment">Added item</param>
        public void RefreshItem(long id, TAppointment appointment)
        {
            // Without a model there is nothing to update, and the item is ignored.
            if (model == null)
            {
                return;
            }

            lvAppointments.BeginUpdate();

            try
            {
                // The card list is the BindingList created in InitAppointmentCards.
                var cardAppointments = gcAppointmets.DataSource as BindingList<TAppointment>;

                // Remove existing item if we already have one
                var projectModel = model.Appointments?.FirstOrDefault(i => i.Id == id);

                // The card list is searched only when the model held the id, so a card with that
                // id that is missing from the model stays in the list.
                if (projectModel != null)
                {
                    model.Appointments.Remove(projectModel);
                    projectModel = cardAppointments.FirstOrDefault(i => i.Id == id);

                    if (projectModel != null)
                    {
                        cardAppointments.Remove(projectModel);
                    }
                }

                // Then if item was sent to refresh - add it to the collection.
                if (appointment != null)
                {
                    // Example: RefreshItem(42, null) removes item 42 from the model and the cards,
                    // while RefreshItem(42, item) replaces it. The added item's own Id is not
                    // compared with the id argument.
                    model.Appointments.Add(appointment);

                    if (!appointment.IsClosed)
                    {
                        // Only open items with no start or no resource become cards; scheduled
                        // ones appear through RefreshAppointments.
                        if (!appointment.Start.HasValue ||
                            appointment.Resource == null)
                        {
                            cardAppointments.Add(appointment);
                        }
                    }
                }

                // The whole scheduler is rebuilt from the model, so an item that now has a start
                // and a resource shows there and a removed one disappears.
                RefreshAppointments();
            }
            finally
            {
                // RefreshData makes the card view re-read the list after the changes above.
                lvAppointments.RefreshData();
                lvAppointments.EndUpdate();
            }
        }

        private DevExpress.XtraScheduler.Appointment AddAppointment(TAppointment appointment)
        {
            // Start.Value throws for an item without a start; the callers add only items with a
            // start, and the drop handler sets Start first.
            var result = schedulerDataStorage.Appointments.CreateAppointment(AppointmentType.Normal,
                appointment.Start.Value,
                appointment.Duration, GetAppointmentSubject(appointment));
            // Appointment and RowHandle are linked here, and every handler above casts RowHandle
            // back to the item.
            result.ResourceId = appointment.Resource?.Id;
            result.RowHandle = appointment;

            schedulerDataStorage.Appointments.Add(result);

            return result;
        }

        protected override void Dispose(bool disposing)
        {
            // Disposes the container's components; the scheduler storage was registered with it in
            // InitializeComponent.
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            if (ribbon != null)
            {
                // Unsubscribing stops a later ribbon refresh from calling into this disposed view.
                ribbon.OnRefresh -= RibbonOnSetMenuProvider;
            }

            if (ribbonControl != null)
            {
                // Items are collected before the groups are cleared, because once the links are
                // gone they can no longer be found.
                var ribbonBarItems = homeRibbonPage.Groups.SelectMany(i => i.ItemLinks.Select(l => l.Item)).Distinct()
                    .ToList();

                while (homeRibbonPage.Groups.Count > 0)
                {
                    var homeRibbonPageGroup = homeRibbonPage.Groups[0];
                    homeRibbonPageGroup.ItemLinks.Clear();
                    homeRibbonPage.Groups.Remove(homeRibbonPageGroup);
                }

                // The page is removed from the ribbon and disposed only after its groups have been
                // emptied and removed.
                ribbonControl.Pages.Remove(homeRibbonPage);
                homeRibbonPage.Dispose();

                // Every item linked into the page, including action items, is removed from the
                // shared ribbon item collection and disposed.
                foreach (var item in ribbonBarItems)
                {
                    ribbonControl.Items.Remove(item);
                    item.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Loads the content of this view
        /// </summary>
        /// <param name="e"></param>
        protected override async void OnLoad(EventArgs e)
        {
            // Config is read without a null check, so the view must have been through Init before
            // it loads.
            base.OnLoad(e);

            if (Config.OnLoad == null)
            {
                return;
            }

            // The load callback runs through ExecuteAsInteractiveAsync; the control continues
            // loading without waiting for it.
            await Config.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(Config.OnLoad);
        }

        /// <summary>
        /// Clears the card list and the scheduler resources, adds one scheduler resource per model
        /// resource with its Code as caption, and fills the cards with open items that have no
        /// start or no resource.
        /// </summary>
        private void RefreshBindings()
        {
            lvAppointments.BeginUpdate();
            schedulerControl.BeginUpdate();

            try
            {
                var cardAppointments = gcAppointmets.DataSource as BindingList<TAppointment>;
                cardAppointments.Clear();
                schedulerDataStorage.Resources.Clear();

                if (model == null)
                {
                    return;
                }

                // With no resources, no appointments are shown either, not even as cards.
                if (model.Resources.IsEmpty())
                {
                    return;
                }

                foreach (var resourceInfo in model.Resources)
                {
                    // The resource keeps its ResourceInfo in RowHandle so the painter and the drop
                    // handler can get back to it.
                    var schedulerResource = schedulerDataStorage.Resources.CreateResource(resourceInfo.Id, resourceInfo.Code);
                    schedulerResource.RowHandle = resourceInfo;
                    schedulerDataStorage.Resources.Add(schedulerResource);
                }

                if (!model.Appointments.IsEmpty())
                {
                    foreach (var appointment in model.Appointments)
                    {
                        if (appointment.IsClosed)
                        {
                            continue;
                        }

                        // Example: an open item with a start but no resource becomes a card, while
                        // one with both a start and a resource is left to RefreshAppointments.
                        if (!appointment.Start.HasValue ||
                            appointment.Resource == null)
                        {
                            cardAppointments.Add(appointment);
                        }
                    }
                }
            }
            finally
            {
                // RefreshAppointments runs in finally, so the scheduler is rebuilt even after the
                // early returns.
                RefreshAppointments();

                lvAppointments.EndUpdate();
                schedulerControl.EndUpdate();
            }
        }

        /// <summary>
        /// Clears scheduler appointments and cached time periods, then reloads per resource time
        /// periods, absence overlays and scheduled work items for the visible interval.
        /// </summary>
        private void RefreshAppointments()
        {
            schedulerControl.BeginUpdate();

            try
            {
                // Scheduler appointments and cached time reasons are rebuilt from scratch on every
                // call, including every VisibleIntervalChanged, so any change made directly to the
                // storage is lost.
                schedulerDataStorage.Appointments.Clear();
                resourceTimeReasons.Clear();

                if (model == null)
                {
                    return;
                }

                if (model.Resources.IsEmpty())
                {
                    return;
                }

                // Bounds of what the timeline shows now; both the time period query and the work
                // item filter are based on it.
                var interval = schedulerControl.ActiveView.GetVisibleIntervals().Interval;

                // Add time periods for each resource
                foreach (var resource in model.Resources)
                {
                    if (resource.TimePeriodProvider != null)
                    {
                        // Time reasons are fetched for one extra day on each side of the visible
                        // interval, so cells at the edges can still be shaded by periods that
                        // straddle the boundary.
                        var reasonsByTypes = resource.TimePeriodProvider.GetTimeReasons(
                            interval.Start.Date.AddDays(-1),
                            interval.End.Date.AddDays(1));

                        // Stored even when the provider returns no periods, so the painter finds
                        // an empty entry and leaves the colour unchanged.
                        resourceTimeReasons[resource] = reasonsByTypes;

                        if (!reasonsByTypes.IsEmpty() &&
                            reasonsByTypes.TryGetValue(TimeReasonType.Absence, out var absencePeriods))
                        {
                            // Absence periods are cast to TimeAbsencePeriodInfo, so a provider
                            // must return that type under Absence or the cast throws; their
                            // RowHandle is the period, not a TAppointment.
                            foreach (var period in absencePeriods.Cast<TimeAbsencePeriodInfo>())
                            {
                                // Absence overlays are ordinary scheduler appointments, but the
                                // drag, resize and delete checks in Init refuse them because their
                                // RowHandle is not a work item.
                                var overlayAppointment = schedulerDataStorage.Appointments.CreateAppointment(
                                    AppointmentType.Normal,
                                    period.Start,
                                    period.Duration, period.Subject);

                                overlayAppointment.ResourceId = resource.Id;
                                overlayAppointment.RowHandle = period;

                                schedulerDataStorage.Appointments.Add(overlayAppointment);
                            }
                        }
                    }
                }

                if (model.Appointments.IsEmpty())
                {
                    return;
                }

                foreach (var appointment in model.Appointments)
                {
                    // Items with both a start and a resource are drawn whether or not they are
                    // closed; only the card list skips closed items.
                    if (!appointment.Start.HasValue ||
                        appointment.Resource == null)
                    {
                        continue;
                    }

                    // Appointments are loaded only when they start no later than a day after the
                    // visible end and end no earlier than two months before the visible start; the
                    // earlier margin is far wider than the later one.
                    if (appointment.Start.Value > interval.End.Date.AddDays(1))
                    {
                        continue;
                    }

                    // Example: with a visible start of 1 March, an item ending on 15 January is
                    // skipped, while one ending on 2 January is also skipped because 1 January is
                    // the cutoff.
                    if (appointment.Start.Value + appointment.Duration < interval.Start.Date.AddMonths(-2))
                    {
                        // Example: with a visible start of 1 March the cutoff is 1 January at
                        // midnight, so an item ending on 15 January is kept and one ending on 31
                        // December is skipped.
                        continue;
                    }

                    AddAppointment(appointment);
                }
            }
            finally
            {
                schedulerControl.EndUpdate();
            }
        }

        /// <summary>
        /// Shows and enables exactly the scales whose types are listed for the chosen setting and
        /// hides all others, inside one update so the timeline redraws once.
        /// </summary>
        private void SetTimeScale(TimeScaleType type)
        {
            schedulerControl.BeginUpdate();

            try
            {
                foreach (TimeScale scale in schedulerControl.TimelineView.Scales)
                {
                    // A scale is shown only if its type is in the selected pair, for example Week
                    // plus Day for the Day setting.
                    var enabled = timeScales[type].Item1.Contains(scale.GetType());
                    // Example: for Month only TimeScaleYear and TimeScaleMonth stay visible and
                    // enabled; the day, hour and 15 minute scales are hidden.
                    scale.Visible = enabled;
                    scale.Enabled = enabled;
                }
            }
            finally
            {
                schedulerControl.EndUpdate();
            }
        }

        /// <summary>
        /// Handles the host ribbon's refresh event; the argument is not used.
        /// </summary>
        private void RibbonOnSetMenuProvider(IRibbon obj)
        {
            // The ribbon control is taken once. The page is built again only when a refresh has
            // removed it from the ribbon.
            if (homeRibbonPage != null && ribbonControl.Pages.Contains(homeRibbonPage))
            {
                return;
            }

            // If the inner control is not a RibbonControl, ribbonControl stays null, InitRibbon
            // does nothing, and the next refresh tries again.
            ribbonControl = ribbonControl ?? ribbon.GetInnerControl() as RibbonControl;

            // InitRibbon creates a new page and new buttons each time; timeScaleButtons is cleared
            // there, so it always refers to the newest page.
            InitRibbon();
        }
    }
}
