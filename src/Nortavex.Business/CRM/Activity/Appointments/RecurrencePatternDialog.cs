/*
 * Backs a dialog for editing an appointment's recurrence, with the pattern, interval, day and
 * month choices plus start, end and occurrence-count fields held as runtime properties of one
 * business item. A Recurrence value loaded through the setter fills those properties with change
 * handling suppressed. After layout, an embedded recurrence control is seeded from them and, when
 * editable, writes its edits back. Edits then go through lookup tables of validators and change
 * handlers that keep the end date and the occurrence count in step. On OK, a Recurrence is rebuilt
 * from the properties by RecurrenceFactory.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using System;
using System.Collections.Generic;
using Nortavex.Business.Recurrence;
using System.Collections;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class RecurrencePatternDialog : BusinessItem
    {
        /// <summary>
        /// Translates property names raised by the embedded RecurrenceControl into this item's
        /// property names. Each key equals its value, so the table works as a filter: control
        /// properties not listed here are ignored by the handler set up in InitRecurrenceControl.
        /// </summary>
        private static readonly IDictionary<string, string> mapPropertyNames = new Dictionary<string, string>
        {
            { "Runtime_Pattern_Dimension_ID", PatternDimensionPropertyName},
            { "Runtime_Interval", IntervalPropertyName},
            { "Runtime_WeekDayPattern", WeekDayPatternPropertyName},
            { "Runtime_Day", DayPropertyName},
            { "Runtime_Day_Dimension_ID", DayDimensionPropertyName},
            { "Runtime_WeekDay_Dimension_ID", WeekDayDimensionPropertyName},
            { "Runtime_Month_Dimension_ID", MonthDimensionPropertyName}
        };

        /// <summary>
        /// Passed with this item to RecurrenceFactory.CreateRecurrence, pairing each Recurrence_
        /// name with the runtime property that supplies its value. GetEndAfter, GetEndDate and the
        /// OK handler all build through this same table.
        /// </summary>
        private static readonly IDictionary<string, string> mapRecurrenceProperties = new Dictionary<string, string>
        {
            { "Recurrence_DateStart", StartDatePropertyName},
            { "Recurrence_TimeStart", StartTimePropertyName},
            { "Recurrence_DateEnd", EndDatePropertyName},
            { "Recurrence_TimeEnd", EndTimePropertyName},
            { "Recurrence_NoEndDate", NoEndDatePropertyName},
            { "Recurrence_EndAfter", EndAfterPropertyName},
            { "Recurrence_Pattern_Dimension_ID", PatternDimensionPropertyName},
            { "Recurrence_Interval", IntervalPropertyName},
            { "Recurrence_WeekDayPattern", WeekDayPatternPropertyName},
            { "Recurrence_Day", DayPropertyName},
            { "Recurrence_Month_Dimension_ID", MonthDimensionPropertyName},
            { "Recurrence_Day_Dimension_ID", DayDimensionPropertyName},
            { "Recurrence_WeekDay_Dimension_ID", WeekDayDimensionPropertyName}
        };

        /// <summary>
        /// Taken from the form host in OnLayoutComplete; it stays null until then, and
        /// OnControlEvent calls it without a check.
        /// </summary>
        private RecurrenceControl recurrenceControl;
        /// <summary>
        /// Holds the last loaded or built recurrence; it changes only in the Recurrence setter or
        /// after a successful OK click.
        /// </summary>
        private Nortavex.Business.Recurrence.Recurrence recurrence;
        /// <summary>
        /// Keyed by BusinessProperty instances rather than names, so both tables can only be filled
        /// in OnCreate after the properties exist.
        /// </summary>
        private IDictionary<BusinessProperty, Action<IInteractive, BusinessProperty, object>> propertyChangedActions;
        private IDictionary<BusinessProperty, Func<IInteractive, BusinessProperty, object, bool>> propertyValidationFuncs;

        private const string PatternDimensionPropertyName = "Runtime_Pattern_Dimension_ID";
        private const string IntervalPropertyName = "Runtime_Interval";
        private const string WeekDayPatternPropertyName = "Runtime_WeekDayPattern";
        private const string DayPropertyName = "Runtime_Day";
        private const string DayDimensionPropertyName = "Runtime_Day_Dimension_ID";
        private const string WeekDayDimensionPropertyName = "Runtime_WeekDay_Dimension_ID";
        private const string MonthDimensionPropertyName = "Runtime_Month_Dimension_ID";
        private const string StartDatePropertyName = "Runtime_StartDate";
        private const string StartTimePropertyName = "Runtime_StartTime";
        private const string EndDatePropertyName = "Runtime_EndDate";
        private const string EndTimePropertyName = "Runtime_EndTime";
        private const string NoEndDatePropertyName = "Runtime_NoEndDate";
        private const string EndAfterPropertyName = "Runtime_EndAfter";

        /// <summary>
        /// Typed access to the start date property; ValidateEndDate compares candidate end dates
        /// against it.
        /// </summary>
        public DateTime StartDate
        {
            get
            {
                return Properties[StartDatePropertyName].ValueAsDateTime;
            }
            set
            {
                Properties[StartDatePropertyName].Value = value;
            }
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add(PatternDimensionPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(IntervalPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(WeekDayPatternPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(DayPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(DayDimensionPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(WeekDayDimensionPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(MonthDimensionPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(StartDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(StartTimePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(EndDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(EndTimePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tDate,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(NoEndDatePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,
                            true, PropertyInfo.ContentType.ctNormal, 0);

            Properties.Add(EndAfterPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
                           true, PropertyInfo.ContentType.ctNormal, 0);

            // Every pattern field, the start date and the count feed RecurrenceEndDate
            // recomputation, while a typed end date recomputes the count instead. Without the
            // suppression flag in OnPropertyChanged these two would trigger each other without
            // end.
            propertyChangedActions = new Dictionary<BusinessProperty, Action<IInteractive, BusinessProperty, object>>()
            {
                { Properties[StartDatePropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[PatternDimensionPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[IntervalPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[WeekDayPatternPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[DayPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[DayDimensionPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[WeekDayDimensionPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[MonthDimensionPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[EndAfterPropertyName], (i, p, o) => RefreshEndDate() },
                { Properties[NoEndDatePropertyName], OnEndAfterChanged },
                { Properties[EndDatePropertyName], (i, p, o) => RefreshEndAfter() },
            };

            propertyValidationFuncs = new Dictionary<BusinessProperty, Func<IInteractive, BusinessProperty, object, bool>>()
            {
                { Properties[EndDatePropertyName], ValidateEndDate }
            };
        }

        /// <summary>
        /// The Recurrence setter runs with change handling suppressed, so OnEndAfterChanged never
        /// locks the end fields while loading; the lock state is applied here from NoEndDate
        /// instead. The start date is always left editable.
        /// </summary>
        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            ExecuteAsInteractive<IInteractive>((i) =>
            {
                Properties[EndDatePropertyName].ReadOnly = Properties[NoEndDatePropertyName].ValueAsBoolean;
                Properties[EndAfterPropertyName].ReadOnly = Properties[NoEndDatePropertyName].ValueAsBoolean;

                Properties[StartDatePropertyName].ReadOnly = false;
            });
            // The embedded control lives in a separate form host; InitRecurrenceControl returns
            // early when it is null or already closed.
            recurrenceControl = ((Host["formHostRecurrenceControl"] as FormHost).BusinessItem as RecurrenceControl);
            InitRecurrenceControl(recurrenceControl);
        }

        /// <summary>
        /// Runs after the base validation and only when that did not cancel. Properties without an
        /// entry in propertyValidationFuncs pass unchanged.
        /// </summary>
        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);

            if (cancel)
                return;

            Func<IInteractive, BusinessProperty, object, bool> func;
            if (propertyValidationFuncs == null || !propertyValidationFuncs.TryGetValue(sender, out func))
                return;

            // NewValue is copied to a local because C# lambdas cannot capture ref parameters.
            // isValid starts false, so the change is cancelled unless the validator actually runs
            // and approves it.
            bool isValid = false;
            object value = NewValue;
            ExecuteAsInteractive<IInteractive>((i) => isValid = func(i, sender, value));
            cancel = !isValid;
        }

        /// <summary>
        /// Only one handler runs at a time: the flag is raised during the action, so property sets
        /// made inside it (such as RefreshEndDate writing EndDate) skip their own handlers. The
        /// base call still runs first for every change.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            Action<IInteractive, BusinessProperty, object> action;
            if (SuppressPropertyChanged || propertyChangedActions == null || !propertyChangedActions.TryGetValue(sender, out action))
                return;

            try
            {
                SuppressPropertyChanged = true;
                ExecuteAsInteractive<IInteractive>((i) => action(i, sender, OldValue));
            }
            finally
            {
                // Reset to false rather than to its earlier value, so a handler reached while
                // another block holds the flag would clear it early; the guard above keeps that
                // from happening here.
                SuppressPropertyChanged = false;
            }
        }


        /// <summary>
        /// Null and default(DateTime) are accepted so the end date can be cleared. Otherwise the
        /// full DateTime values are compared: an end one day before StartDate shows a balloon and
        /// is rejected, while an end equal to StartDate passes because the test is strict.
        /// </summary>
        private bool ValidateEndDate(IInteractive interactive, BusinessProperty property, object newValue)
        {
            if (newValue == null)
                return true;

            var val = ((DateTime)newValue);

            if (val == default(DateTime))
                return true;

            if (val < StartDate)
            {
                property.FindControl()?.BalloonBox(Portal.Translation.GetFieldCurrentCaption("ValidationRuleForEndDate"), "", "msgbox2");
                return false;
            }
            return true;
        }


        /// <summary>
        /// The count read here serves only as a guard in GetEndDate; the factory reads the same
        /// EndAfter property through mapRecurrenceProperties. A count of 0 or less writes null to
        /// the end date.
        /// </summary>
        private void RefreshEndDate()
        {
            int endAfter = Properties[EndAfterPropertyName].ValueAsInt32;
            Properties[EndDatePropertyName].Value = GetEndDate(endAfter);
        }


        private void RefreshEndAfter()
        {
            Properties[EndAfterPropertyName].Value = GetEndAfter();
        }


        /// <summary>
        /// Wired to the NoEndDate flag. Checking it clears both the end date and the count and
        /// locks them; unchecking only unlocks them and leaves them empty until the user or a
        /// recomputation fills them.
        /// </summary>
        private void OnEndAfterChanged(IInteractive interactive, BusinessProperty property, object oldValue)
        {
            BusinessProperty endDateProperty = Properties[EndDatePropertyName];
            BusinessProperty endAfterProperty = Properties[EndAfterPropertyName];
            if (property.ValueAsBoolean)
            {
                endDateProperty.Value = null;
                endAfterProperty.Value = null;
            }
            endDateProperty.ReadOnly = property.ValueAsBoolean;
            endAfterProperty.ReadOnly = property.ValueAsBoolean;
        }

        /// <summary>
        /// Yields null, leaving the count empty, when the pattern is incomplete, NoEndDate is set,
        /// or no end date exists to count up to. Otherwise the factory's recurrence reports how
        /// many occurrences fall within the range, or null if it builds nothing.
        /// </summary>
        private int? GetEndAfter()
        {
            if (!IsPatternValid())
                return null;

            if (Properties[NoEndDatePropertyName].ValueAsBoolean || Properties[EndDatePropertyName].IsEmpty || Properties[PatternDimensionPropertyName].IsEmpty)
                return null;

            return RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties)?.EffectiveNumberOfOccurrences;
        }


        /// <summary>
        /// For a valid pattern with a positive count, the end date is whatever EffectiveEndDate the
        /// freshly built recurrence reports, null if the factory returns null.
        /// </summary>
        private DateTime? GetEndDate(int countOfOccurrences)
        {
            if (countOfOccurrences <= 0 || !IsPatternValid())
                return null;

            return RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties)?.EffectiveEndDate;
        }


        /// <summary>
        /// The pattern id and interval are copied always; the other values only when set, so the
        /// control keeps its own defaults for parts that don't apply to the current pattern.
        /// </summary>
        private void InitRecurrenceControl(RecurrenceControl recurrenceControl)
        {
            if (recurrenceControl == null || recurrenceControl.IsClosed)
                return;

            recurrenceControl.PatternDimensionId = Properties[PatternDimensionPropertyName].ValueAsInt64;
            recurrenceControl.Interval = Properties[IntervalPropertyName].ValueAsInt32;
            if (Properties[WeekDayPatternPropertyName].Value != null)
                recurrenceControl.WeekDayPattern = Properties[WeekDayPatternPropertyName].ValueAsInt32;
            if (Properties[DayPropertyName].Value != null)
                recurrenceControl.Day = Properties[DayPropertyName].ValueAsInt32;
            if (Properties[DayDimensionPropertyName].Value != null)
                recurrenceControl.DayDimensionId = Properties[DayDimensionPropertyName].ValueAsInt64;
            if (Properties[WeekDayDimensionPropertyName].Value != null)
                recurrenceControl.WeekDayDimensionId = Properties[WeekDayDimensionPropertyName].ValueAsInt64;
            if (Properties[MonthDimensionPropertyName].Value != null)
                recurrenceControl.MonthDimensionId = Properties[MonthDimensionPropertyName].ValueAsInt64;
            // A read-only control has no subscription, so nothing flows back. Otherwise each
            // control change is written into the matching property, which goes through
            // OnPropertyChanged and so recomputes the end date.
            if (!recurrenceControl.ReadOnly)
            {
                recurrenceControl.PropertyChanged += (s, o) => 
                {
                    string propName;
                    if (!mapPropertyNames.TryGetValue(s.Name, out propName))
                        return;

                    Properties[propName].Value = s.Value;
                };
            }
        }

        /// <summary>
        /// Only a click on btnOk is handled, and other events reach just the base. Any exception,
        /// from the pattern check or from building the recurrence, is shown as a message and
        /// DialogResult is not set, so the stored recurrence is not replaced by a failed build.
        /// </summary>
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (e.Name == "Click" && sender.Name == "btnOk")
            {
                try
                {
                    recurrenceControl.AssertPatternIsValid();
                    recurrence = RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties);
                    DialogResult = BW2DialogResult.OK;
                }
                catch(Exception ex)
                {
                    ShowInformation<IInteractive>(ex.Message, "Prime", false, null);
                }
            }
        }

        /// <summary>
        /// Assigning fills every runtime property from the given recurrence with change handling
        /// suppressed, so none of the end date or count recomputations run while loading. The value
        /// must not be null, as its PatternType is read right away.
        /// </summary>
        public Nortavex.Business.Recurrence.Recurrence Recurrence
        {
            get
            {
                return recurrence;
            }
            set
            {
                try
                {
                    SuppressPropertyChanged = true;
                    recurrence = value;
                    Properties[PatternDimensionPropertyName].Value = RecurrenceFactory.ConverPatternTypeToGuid(value.PatternType);
                    Properties[IntervalPropertyName].Value = value.Interval;
                    // Only the fields of the matched recurrence type are written. Properties used
                    // by other patterns keep whatever values they held before.
                    switch (value)
                    {
                        case WeeklyRecurrence weeklyRecurrence:
                            Properties[WeekDayPatternPropertyName].Value = weeklyRecurrence.DaysOfTheWeek.ToPrimeDataValue();
                            break;
                        case MonthlyRecurrence monthlyRecurrence:
                            Properties[DayPropertyName].Value = monthlyRecurrence.Day;
                            break;
                        case RelativeMonthlyRecurrence relativeMonthlyRecurrence:
                            Properties[DayDimensionPropertyName].Value = RecurrenceFactory.ConverDayChoiceToGuid(relativeMonthlyRecurrence.DayChoice);
                            Properties[WeekDayDimensionPropertyName].Value = RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeMonthlyRecurrence.WeekdayChoice);
                            break;
                        case YearlyRecurrence yearlyRecurrenceBase:
                            Properties[DayPropertyName].Value = yearlyRecurrenceBase.Day;
                            Properties[MonthDimensionPropertyName].Value = RecurrenceFactory.ConverMonthToGuid(yearlyRecurrenceBase.Month);
                            break;
                        case RelativeYearlyRecurrence relativeYearlyRecurrence:
                            Properties[MonthDimensionPropertyName].Value = RecurrenceFactory.ConverMonthToGuid(relativeYearlyRecurrence.Month);
                            Properties[DayDimensionPropertyName].Value = RecurrenceFactory.ConverDayChoiceToGuid(relativeYearlyRecurrence.DayChoice);
                            Properties[WeekDayDimensionPropertyName].Value = RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeYearlyRecurrence.WeekdayChoice);
                            break;
                    }
                    Properties[StartDatePropertyName].Value = value.StartDate;
                    // Start time is the start date's midnight plus the StartTime span, so a 09:30
                    // StartTime yields the start date at 09:30.
                    Properties[StartTimePropertyName].Value = value.StartDate.Date.Add(value.StartTime);
                    Properties[EndDatePropertyName].Value = value.EffectiveEndDate;
                    // With no effective end date, the end time is placed on the start date
                    // instead.
                    Properties[EndTimePropertyName].Value = (value.EffectiveEndDate ?? value.StartDate).Date.Add(value.EndTime);
                    // The count gets the stored NumberOfOccurrences, whereas the end date above
                    // uses the effective end date.
                    Properties[EndAfterPropertyName].Value = value.NumberOfOccurrences;
                    Properties[NoEndDatePropertyName].Value = value.NoEndDate;
                }
                finally
                {
                    SuppressPropertyChanged = false;
                }
            }
        }

        /// <summary>
        /// A pattern is usable when one is chosen, the interval is at least 1, and, for the weekly
        /// pattern only, some weekday selection exists. The pattern property is a string, but its
        /// Int64 value is compared against the weekly dimension's Id.
        /// </summary>
        private bool IsPatternValid()
        {
            if (Properties[PatternDimensionPropertyName].IsEmpty)
                return false;

            if (Properties[IntervalPropertyName].ValueAsInt32 <= 0)
                return false;

            if (Properties[PatternDimensionPropertyName].ValueAsInt64 == Constants.Activities.Dimensions.RecurrencePatternWeek.Id
                && Properties[WeekDayPatternPropertyName].IsEmpty)
                return false;

            return true;
        }
    }
}
