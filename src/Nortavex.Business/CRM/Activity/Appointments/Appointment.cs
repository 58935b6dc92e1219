/*
 * Models a calendar appointment as a business item: it keeps the appointment's properties, its
 * attendees and resources, its recurrence state and its online booking data, and turns a save into
 * appointment commands. Two inner collections read attendees and resources from the tag input
 * controls once the layout exists, and from the database before that. An appointment created as a
 * participant is an attendee appointment; it mirrors a master appointment and most of its
 * inherited properties are locked. The lifecycle runs OnCreate, then OnAfterOpen, OnLayout and
 * OnLayoutComplete. OnBeforeSave validates the item and picks an occurrence update mode, and
 * OnSaveInternal consumes that mode, builds a model and queues commands and events into the same
 * database script. OnDeleteItem cascades the deletion to participant appointments, bookings, block
 * dates and resource reservations.
 */
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BusinessSuite.Common;
using OblaTec.BusinessSuite.Recurrences;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.CRM.Activity.Appointments.Booking;
using Nortavex.Business.CRM.Activity.Appointments.Model;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants.Activities;
using static Nortavex.Business.Constants.Common;
using static Nortavex.Business.Constants.Organization;
using Nortavex.Business.EmailAccountInfos;
using Nortavex.Business.Erp.Services;
using Nortavex.Business.Recurrence;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class Appointment : ActivityBase, IEmailTagInputControllerBusinessItem, IAppointmentAttendeeEventSource,
        IReminderActivityItem
    {
        /// <summary>
        /// Service lookups are wrapped in Lazy so the container is queried only when a service is
        /// first used. The attendee event service queues invitation replies at save, and the
        /// booking service queues date changes of booked appointments.
        /// </summary>
        private readonly Lazy<IAppointmentAttendeeEventService> appointmentAttendeeEventService = new Lazy<IAppointmentAttendeeEventService>(() => ContainerFactory.GetItem<IAppointmentAttendeeEventService>());
        private readonly Lazy<IBookingEventService> bookingEventService = new Lazy<IBookingEventService>(() => ContainerFactory.GetItem<IBookingEventService>());
        private readonly Lazy<IRecurrenceTranslationService> recurrenceTranslationService =
            new Lazy<IRecurrenceTranslationService>(() => ContainerFactory.GetItem<IRecurrenceTranslationService>());

        /// <summary>
        /// Used only by SetRecurrenceEndDate to complete the recurrence at the date the user
        /// enters.
        /// </summary>
        private readonly Lazy<IRecurrenceService> recurrenceService = new Lazy<IRecurrenceService>(() => ContainerFactory.GetItem<IRecurrenceService>());
        /// <summary>
        /// Logs the case where an attendee appointment is moved to the dates carried by an incoming
        /// invitation.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Connectivity.Calendar");
        /// <summary>
        /// StartEndDatesChanged checks these names; a change to either one counts as a date change.
        /// </summary>
        private static readonly string[] StartEndDateProperties = { "Activity_DateStart", "Activity_DateEnd" };

        /// <summary>
        /// Properties that an attendee appointment takes from its master. When HasChangeException
        /// is true, the property may still differ in an attendee appointment that has no master id.
        /// SetReadOnly locks such a property only when the master id is set, and the calendar-UID
        /// branch of the inherited-value check skips it. The same list drives
        /// AffectsExistingAttendees.
        /// </summary>
        private static readonly (string Name, bool HasChangeException)[] AttendeeAppointmentInheritedMasterProperties =
            {
                ("Activity_DateStart", HasChangeException: false),
                ("Activity_DateEnd", HasChangeException: false),
                ("Activity_IsAllDay", HasChangeException: false),
                ("Activity_Subject", HasChangeException: false),
                ("Activity_Project_ID", HasChangeException: true),
                ("Activity_ProjectTask_ID", HasChangeException: true),
                ("Activity_Product_ID", HasChangeException: false),
                ("Activity_Location", HasChangeException: false),
                ("Activity_Account_ID", HasChangeException: true),
                ("Activity_AccountContact_ID", HasChangeException: true),
                ("Activity_Private_Dimension_ID", HasChangeException: true),
            };

        /// <summary>
        /// Pairs each processing type dimension with its minutes property.
        /// SetPrePostProcessingReadOnly locks the type for all-day appointments, and locks the
        /// minutes whenever the type is empty.
        /// </summary>
        private static readonly (string PrePostProcessingDimension, string PrePostProcessingMinutes)[]
            PrePostProcessingProperties =
            {
                ("Activity_PreProcessingType_Dimension_ID", "Activity_PreProcessingMinutes"),
                ("Activity_PostProcessingType_Dimension_ID", "Activity_PostProcessingMinutes")
            };

        /// <summary>
        /// Key of a DeleteInfo custom item. The organizer's delete sets it before deleting the
        /// participant appointments, and OnDeleteItem refuses to delete a non-organizer appointment
        /// unless it is present.
        /// </summary>
        public const string DeleteByMasterAppointment = "deletingmasterappointment";

        /// <summary>
        /// Values of the pattern type list. PatternTypeNone removes the recurrence and
        /// PatternTypeUserDefined opens the recurrence dialog; OnPatternTypeChanged casts any other
        /// value to PatternType.
        /// </summary>
        private const int PatternTypeNone = 0;
        private const int PatternTypeUserDefined = 100;
        /// <summary>
        /// Runtime properties added in OnCreate. The pattern type and the two changed flags have
        /// MustNotSave set to false, while the pattern description is display text only.
        /// AddAttendee/RemoveAttendee and AddResource/RemoveResource set the flags.
        /// </summary>
        private const string PatternTypePropertyName = "Runtime_RecurrencePatternType";
        private const string PatternDescriptionPropertyName = "Runtime_RecurrencePatternDescription";
        private const string AttendeesChangedPropertyName = "Runtime_AttendeesChanged";
        private const string ResourcesChangedPropertyName = "Runtime_ResourcesChanged";
        private const string ShowRecurrenceMenuKey = "ShowRecurrence";
        /// <summary>
        /// When the pattern has no end date, SetRecurrenceEndDate offers today plus this many days
        /// as the default end date.
        /// </summary>
        private const int DefaultRecurrenceDurationInDays = 30;

        /// <summary>
        /// Maps each booking field shown on the appointment to its data type, its browse dimension
        /// (for ID fields) and a getter on AppointmentBooking. OnCreate adds each entry as a
        /// property, OnLayout fills them from the booking, and OnPropertyChanged writes the booking
        /// value back after every edit. Key lookups ignore case.
        /// </summary>
        private static readonly Dictionary<string, (BusinessProperty.BusinessPropertyDataTypeEnum DataType, string DimensionGUID, Func<AppointmentBooking, object> ValueProvider)> AppointmentBookingProperties =
            new Dictionary<string, (BusinessProperty.BusinessPropertyDataTypeEnum DataType, string DimensionGUID, Func<AppointmentBooking, object> ValueProvider)>(StringComparer.InvariantCultureIgnoreCase)
            {
                { "AppointmentBooking_BookingDate", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tDate, DimensionGUID: null, ValueProvider: x => x.BookingDate) },
                { "AppointmentBooking_DateStart", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tDate, DimensionGUID: null, ValueProvider: x => x.DateStart) },
                { "AppointmentBooking_DateEnd", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tDate, DimensionGUID: null, ValueProvider: x => x.DateEnd) },
                { "AppointmentBooking_AppointmentBookingType_ID", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tID, DimensionGUID: Nortavex.Business.Constants.Activities.Objects.AppointmentBookingType.Guid, ValueProvider: x => x.AppointmentBookingTypeId) },
                { "AppointmentBooking_Personnel_ID", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tID, DimensionGUID: Nortavex.Business.Constants.Organization.Objects.Employee.Guid, ValueProvider: x => x.EmployeeId) },
                { "AppointmentBooking_Email", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Email) },
                { "AppointmentBooking_Phone", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Phone) },
                { "AppointmentBooking_Salutation", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Salutation) },
                { "AppointmentBooking_FirstName", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.FirstName) },
                { "AppointmentBooking_LastName", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.LastName) },
                { "AppointmentBooking_Subject", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Subject) },
                { "AppointmentBooking_Remarks", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Remarks) },
                { "AppointmentBooking_Company", (Type: BusinessProperty.BusinessPropertyDataTypeEnum.tString, DimensionGUID: null, ValueProvider: x => x.Company) }
            };

        /// <summary>
        /// For a Google Calendar appointment opened by a user who is not an API user, SetReadOnly
        /// locks every property except these.
        /// </summary>
        private static readonly System.Collections.Generic.HashSet<string> editablePropertiesForGoogleAppointments =
                new System.Collections.Generic.HashSet<string>()
                {
                    "Runtime_ReminderDuration",
                    "Activity_Remarks",
                    "Activity_Location",
                    "Activity_Private_Dimension_ID"
                };

        /// <summary>
        /// If a non-API user changes any of these properties on a Google Calendar appointment,
        /// OnBeforeSave cancels the save.
        /// </summary>
        private static readonly System.Collections.Generic.HashSet<string> editableOnlyFromGoogleCalendarProperties =
            new System.Collections.Generic.HashSet<string>()
            {
                "Activity_Subject",
                "Activity_DateStart",
                "Activity_DateEnd",
                "Activity_IsAllDay",
                "Activity_PreProcessingMinutes",
                "Activity_PostProcessingMinutes",
                "Activity_ShowTimeAs_Dimension_ID",
                "Activity_Status_Dimension_ID",
                "Activity_Project_ID",
                "Activity_Account_ID",
                "Activity_AccountContact_ID"
            };
        /// <summary>
        /// Created in OnCreate and created again after each save, so the next change comparison
        /// starts from freshly loaded database state.
        /// </summary>
        private AppointmentAttendeeCollection attendees;
        private AppointmentResourceCollection resources;
        private AppointmentBookingSource appointmentBookingSource;
        private AppointmentEmailTagInputController appointmentAttendeeInputController;
        private AppointmentResourceTagInputController appointmentResourceInputController;
        /// <summary>
        /// Available-times list from the layout, when the form has one; double-clicking a row moves
        /// the appointment to that slot.
        /// </summary>
        private List listAvailableTimes;
        /// <summary>
        /// Comment entered with an Accept, Tentative or Reject reply; OnSaveInternal passes it
        /// along with the queued invitation status update.
        /// </summary>
        private string attendeeeReplyCustomText;
        /// <summary>
        /// Set when the master's dates arrive from outside through UpdateAttendeeAppointmentDates
        /// or SetAttendeeExternalMasterUpdate. It lets the calendar-UID branch of the
        /// inherited-value check accept changed inherited properties.
        /// </summary>
        private bool attendeeExternalMasterUpdate;
        /// <summary>
        /// Set by Complete, Snooze and DismissReminder, so that a reminder date changed by them
        /// does not make an occurrence count as changed.
        /// </summary>
        private bool reminderOccurrenceUpdate;
        private AppointmentAttendeeAvailabilityService appointmentAttendeeAvailabilityService;
        /// <summary>
        /// The pattern as edited in this item; null when the appointment does not recur.
        /// SetOriginalRecurrence stores a clone, so edits here do not touch originalRecurrence.
        /// </summary>
        private Recurrence.Recurrence currentRecurrence;
        /// <summary>
        /// Pattern and property values of the recurrence this occurrence came from. It is the
        /// baseline for exception detection and for the save model, and OnSaveInternal clears it.
        /// </summary>
        private AppointmentRecurrenceInfo originalRecurrence;
        /// <summary>
        /// Chosen in OnBeforeSave when still null, then used and reset by OnSaveInternal.
        /// ToRecurrence presets it so that no dialog appears.
        /// </summary>
        private OccurrenceUpdateMode? occurrenceUpdateMode;

        /// <summary>
        /// Returns the appointment's own ID for a master appointment. For an attendee appointment
        /// it returns the master activity id, or 0 when that property is empty or holds a ResolveID
        /// instead of a number.
        /// </summary>
        public long GetMasterItemID()
        {
            if (!this.IsAttendeeAppointment)
            {
                return this.ID;
            }
            if (this.Properties["Activity_Master_Activity_ID"].IsEmpty)
            {
                return 0L;
            }
            if (this.Properties["Activity_Master_Activity_ID"].Value is ResolveID)
            {
                return 0L;
            }
            return this.Properties["Activity_Master_Activity_ID"].ValueAsInt64;
        }

        /// <summary>
        /// The Activity_CreatedAsParticipant flag alone decides whether the item is treated as an
        /// attendee appointment everywhere in the class.
        /// </summary>
        public bool IsAttendeeAppointment => Properties["Activity_CreatedAsParticipant"].ValueAsBoolean;

        public string Subject => Properties["Activity_Subject"].ValueAsString;

        public string Location
        {
            get => Properties["Activity_Location"].ValueAsString;
            set => Properties["Activity_Location"].Value = value;
        }

        public DateTime StartDate
        {
            get => Properties["Activity_DateStart"].ValueAsDateTime;
            set => Properties["Activity_DateStart"].Value = value;
        }

        public DateTime EndDate
        {
            get => Properties["Activity_DateEnd"].ValueAsDateTime;
            set => Properties["Activity_DateEnd"].Value = value;
        }

        public bool IsAllDay
        {
            get => Properties["Activity_IsAllDay"].ValueAsBoolean;
            set => Properties["Activity_IsAllDay"].Value = value;
        }

        /// <summary>
        /// The setter writes the start before the end, and each write raises its own property
        /// change, so handlers briefly see the new start with the old end.
        /// </summary>
        public DateTimeInterval Interval
        {
            get => new DateTimeInterval(StartDate, EndDate);
            set
            {
                StartDate = value.Start;
                EndDate = value.End;
            }
        }

        /// <summary>
        /// Converts the dates through EmployeeCalendarInterval using the all-day flag; this
        /// interval is what conflict checks use.
        /// </summary>
        public DateTimeInterval EffectiveInterval => EmployeeCalendarInterval.AppointmentToInteval(StartDate, EndDate, IsAllDay);

        /// <summary>
        /// The start the appointment had in its pattern. OnBeforeSave sets it for non-occurrences
        /// when the item is new or its start changed, and the neighbour check compares against it.
        /// </summary>
        public DateTime OriginalStartDate => Properties["CalendarActivity_DateOriginalStart"].ValueAsDateTime;

        /// <summary>
        /// CalendarUID https://datatracker.ietf.org/doc/html/rfc5545
        /// </summary>
        public string ICalUid
        {
            // Returns the stored calendar UID when there is one; otherwise it builds one from the
            // portal GUID and two ids. An occurrence uses the recurrence id, paired with the
            // master recurrence id for an attendee and with 0 otherwise. Any other appointment
            // pairs the master item id with its own id. For example, master 500 gives (guid, 500,
            // 500) and its attendee appointment 501 gives (guid, 500, 501). A new item with ID 0
            // throws because it has no id yet.
            get
            {
                if (!string.IsNullOrEmpty(Properties["CalendarActivity_CalendarUID"].ValueAsString))
                {
                    return Properties["CalendarActivity_CalendarUID"].ValueAsString;
                }

                if (ID == 0L)
                {
                    throw new InvalidOperationException("Cannot generate ICalUid for a new appointment");
                }

                if (IsOccurrence)
                {
                    if (IsAttendeeAppointment)
                        return new CalendarUid(Portal.GUID, GetMasterRecurrenceId(), RecurrenceId).ToString();
                    return new CalendarUid(Portal.GUID, 0L, RecurrenceId).ToString();
                }

                return new CalendarUid(Portal.GUID, GetMasterItemID(), ID).ToString();
            }
        }

        public ItemUniqueId AssigneeUniqueId
        {
            // Empty when no employee is assigned; otherwise it pairs the employee id with that
            // employee's BO id, looked up from the portal.
            get
            {
                var employeeId = this.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
                if (employeeId == 0)
                {
                    return ItemUniqueId.Empty;
                }
                return new ItemUniqueId(employeeId, this.Portal.GetItemBOID(employeeId));
            }
        }

        /// <summary>
        /// The name and email come from the stored organizer fields. The unique id is filled only
        /// for a master appointment, because the assignee of an attendee appointment is the
        /// attendee.
        /// </summary>
        public AppointmentOrganizer Organizer => new AppointmentOrganizer(
            Properties["CalendarActivity_OrganizerName"].ValueAsString,
            Properties["CalendarActivity_OrganizerEmail"].ValueAsString,
            this.IsAttendeeAppointment ? ItemUniqueId.Empty : this.AssigneeUniqueId);

        /// <summary>
        /// These delegate to the collections; a read may rebuild the list from the tag input
        /// controls.
        /// </summary>
        public IReadOnlyList<AppointmentAttendee> Attendees => attendees.CurrentAttendees;

        public IReadOnlyList<AppointmentResource> Resources => resources.CurrentResources;

        /// <summary>
        /// True when a recurrence id is saved, or when a pattern was set in this session. A new
        /// appointment that has just been given a pattern therefore already counts as an
        /// occurrence.
        /// </summary>
        public bool IsOccurrence => !Properties["Activity_Recurrence_ID"].IsEmpty || currentRecurrence != null;

        /// <summary>
        /// Returns 0 while Activity_Recurrence_ID holds a ResolveID, so callers treat an id that is
        /// not yet known like no recurrence.
        /// </summary>
        public long RecurrenceId
        {
            get
            {
                if (Properties["Activity_Recurrence_ID"].Value is ResolveID)
                {
                    return 0L;
                }
                return Properties["Activity_Recurrence_ID"].ValueAsInt64;
            }
        }

        /// <summary>
        /// Will pop up a wizard if there is any attendee that has another appointment on this time.
        /// </summary>
        public bool CheckConflictsOnSave { get; set; }

        /// <summary>
        /// Checks whether the changes can cause conflicts for existing attendees by changing interval or assigned person
        /// </summary>
        public bool AffectsExistingAttendees =>
            AttendeeAppointmentInheritedMasterProperties.Any(inheritedProperty => Properties[inheritedProperty.Name].HasChanged)
            || Properties["Activity_AssignedTo_Personnel_ID"].HasChanged;

        /// <summary>
        /// True when either Activity_DateStart or Activity_DateEnd has changed.
        /// </summary>
        public bool StartEndDatesChanged => StartEndDateProperties.Any(propertyName => Properties[propertyName].HasChanged);

        public bool IsRecurrenceException
        {
            // An occurrence is an exception when the recurrence-copied properties changed, or when
            // its times differ from the current pattern's times. For example, with a pattern of
            // 09:00–10:00, moving the item to 09:30–10:30 makes it an exception. Moving only the
            // date with the same times does not, by this check.
            get
            {
                if (!this.IsOccurrence)
                {
                    // not an occurrence
                    return false;
                }

                if (this.RecurrenceUpdatePropertiesHaveChanged)
                {
                    return true;
                }
                if (this.currentRecurrence != null)
                {
                    // start time or end time changed - no need to check Date as StartDate, EndDate are based on current recurrence date!
                    return currentRecurrence.StartTime != this.StartDate.TimeOfDay
                        || currentRecurrence.EndTime != this.EndDate.TimeOfDay;
                }
                return false;
            }
        }

        private bool RecurrenceUpdatePropertiesHaveChanged
        {
            // A saved occurrence counts as changed when any recurrence-copied property changed, or
            // when the reminder date changed outside reminder actions. A new occurrence compares
            // its current values with those captured from the parent in
            // InitByRecurrenceAppointment, dates and reminder included. It is false when no such
            // baseline exists.
            get
            {
                if (ID != 0)
                {
                    // id non-zero can be only occurrence of existing recurrence
                    return (!this.reminderOccurrenceUpdate && Properties["Activity_DateReminder"].HasChanged)
                           || RecurrenceService.AppointmentCreateProperties.Any(propertyName =>
                               Properties[propertyName.Item2].HasChanged);
                }

                // new item - set as changed only if the values are different than in parent item 
                return originalRecurrence?.PropertyValues != null
                       && originalRecurrence.PropertyValues.Where(propertyName => !Properties[propertyName.Key].IsValueEqual(propertyName.Value))
                           .ToList()
                           .Any();
            }
        }

        /// <summary>
        /// Attendee events raised from an appointment carry no recurrence pattern.
        /// </summary>
        Recurrence.Recurrence IAppointmentAttendeeEventSource.RecurrencePattern => null;

        /// <summary>
        /// An appointment is public only when its private dimension equals the public security id.
        /// </summary>
        bool IAppointmentAttendeeEventSource.IsPublic =>
            this.Properties["Activity_Private_Dimension_ID"].ValueAsInt64 == Constants.Common.Dimensions.SecurityPublic.Id;

        /// <summary>
        /// Reads the stored source as an integer and casts it to the enum; SetReadOnly,
        /// OnBeforeSave and RestoreFromRecycleBin use it to restrict Google Calendar appointments.
        /// </summary>
        private ActivitySource ActivitySource => (ActivitySource)this.Properties["CalendarActivity_Source"].ValueAsInt32;

        protected override void OnCreate()
        {
            base.OnCreate();

            // Only a new item with no dates gets the default interval from the time service; an
            // opened appointment keeps its stored dates.
            if (this.ID == 0)
            {
                if (this.Interval.IsEmpty)
                {
                    this.Interval = AppointmentInterval.GetDefaultInterval(ContainerFactory.GetItem<ITimeService>());
                }
            }

            // Adds the configured minute choices to the pre- and post-processing minute lists.
            var timeIntervalValueProvider = ContainerFactory.GetItem<ITimeIntervalValueProvider>();
            DateTimeFunctions.AddMinutesToListItems(this.Properties["Activity_PreProcessingMinutes"], timeIntervalValueProvider.PreProcesingMinutes.ToArray());
            DateTimeFunctions.AddMinutesToListItems(this.Properties["Activity_PostProcessingMinutes"], timeIntervalValueProvider.PostProcesingMinutes.ToArray());

            // The collections must exist before anything reads Attendees, Resources or
            // AllEmployeeIds; their data still loads lazily.
            attendees = new AppointmentAttendeeCollection(this);
            resources = new AppointmentResourceCollection(this);
            // Conflict checking on save defaults to on for interactive sessions and off otherwise;
            // callers may override it.
            CheckConflictsOnSave = this.Application.Interactive;
            // The pattern type list is built now, so the None entry depends on whether a
            // recurrence id was already stored at creation.
            var recurrencePatternTypeProperty = this.Properties.Add(PatternTypePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tID, true);
            recurrencePatternTypeProperty.ListItems = this.GetPatternTypeListItems();
            recurrencePatternTypeProperty.MustNotSave = false;
            this.Properties.Add(PatternDescriptionPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString).MustNotSave = true;
            this.Properties.Add(AttendeesChangedPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).MustNotSave = false;
            this.Properties.Add(ResourcesChangedPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).MustNotSave = false;
            // Registers the menu entry that OnControlEvent adds to the pattern description popup
            // and OnMenuItemClick handles.
            this.Menus.Add(ShowRecurrenceMenuKey, ShowRecurrenceMenuKey, "clbappointmentrecurring", "");
            this.appointmentBookingSource = new AppointmentBookingSource(this);
            // Adds each booking field as a runtime property of its mapped type and sets its browse
            // dimension, which is null for plain values.
            foreach (var propertyValue in AppointmentBookingProperties)
            {
                this.Properties.Add(propertyValue.Key, propertyValue.Value.DataType, true).BrowseGUID = propertyValue.Value.DimensionGUID;
            }
        }

        protected override void SetDefaultSecurity()
        {
            // Applies the appointment's default security entry from the registry, with the public
            // security dimension.
            base.SetDefaultSecurity(
                Nortavex.Business.Constants.Activities.Registry.DefaultAppointmentSecurity,
                Nortavex.Business.Constants.Common.Dimensions.SecurityPublic.Id);
        }

        /// <summary>
        /// Prepares a new occurrence created from a parent recurrence. It captures the parent's
        /// values for the recurrence-copied properties, keyed by appointment property name,
        /// together with this item's dates and reminder, which must already be set. That dictionary
        /// becomes the baseline RecurrenceUpdatePropertiesHaveChanged compares against. The
        /// attendees and resources passed in become the original lists that CreateModel uses while
        /// the item is unsaved.
        /// </summary>
        public void InitByRecurrenceAppointment(RecurrenceAppointment parentRecurrence, IReadOnlyList<AppointmentAttendee> attendees, IReadOnlyList<AppointmentResource> resources)
        {
            var propertyValues = RecurrenceService.AppointmentCreateProperties
                .ToDictionary(x => x.Item2, x => parentRecurrence.Properties[x.Item1].Value);
            propertyValues.Add("Activity_DateStart", this.StartDate);
            propertyValues.Add("Activity_DateEnd", this.EndDate);
            propertyValues.Add("Activity_DateReminder", this.Properties["Activity_DateReminder"].ValueAsDateTime);
            this.originalRecurrence = new AppointmentRecurrenceInfo(parentRecurrence.RecurrencePattern.Clone(), propertyValues, attendees, resources);
            this.SetOriginalRecurrence(parentRecurrence.RecurrencePattern);
        }

        private void SetOriginalRecurrence(Recurrence.Recurrence originalRecurrence)
        {
            // The clone keeps edits to the current pattern away from the stored original.
            this.currentRecurrence = originalRecurrence.Clone();
            var suppressPropertyChanged = this.SuppressPropertyChanged;
            try
            {
                this.SuppressPropertyChanged = true;
                // Both the value and the original value are written, and change events are
                // suppressed, so loading a pattern neither counts as a change nor triggers
                // OnPatternTypeChanged. The caller's suppression state is restored afterwards.
                this.Properties[PatternTypePropertyName].ManagedValue = (int)this.currentRecurrence.PatternType;
                this.Properties[PatternTypePropertyName].OriginalValue = (int)this.currentRecurrence.PatternType;
                this.Properties[PatternDescriptionPropertyName].ManagedValue = this.recurrenceTranslationService.Value.GetText(this.currentRecurrence);
            }
            finally
            {
                this.SuppressPropertyChanged = suppressPropertyChanged;
            }
        }

        public void SetRecurrence(Recurrence.Recurrence recurrence)
        {
            // The pattern type is written under suppression, so it does not re-enter
            // OnPatternTypeChanged, which itself calls this method. ForceSave makes sure the value
            // is saved even when it looks unchanged.
            var suppressPropertyChanged = this.SuppressPropertyChanged;
            try
            {
                this.SuppressPropertyChanged = true;
                this.Properties[PatternTypePropertyName].Value = recurrence != null ? (int)recurrence.PatternType : PatternTypeNone;
                this.Properties[PatternTypePropertyName].ForceSave = true;
            }
            finally
            {
                this.SuppressPropertyChanged = suppressPropertyChanged;
            }

            this.currentRecurrence = recurrence;
            // A new pattern moves the dates onto its first occurrence. Passing null clears the
            // pattern and its description but leaves the dates alone.
            if (recurrence != null)
            {
                this.SetDatesAsFirstOccurrence();
            }

            // The description is written without suppression, so its change is raised normally.
            this.Properties[PatternDescriptionPropertyName].Value = this.currentRecurrence == null
                ? null
                : this.recurrenceTranslationService.Value.GetText(this.currentRecurrence);
        }

        private void SetDatesAsFirstOccurrence()
        {
            // Moves the start to the first occurrence date while keeping its time and the original
            // duration. For example, a Monday 09:00–10:30 appointment with a weekly Wednesday
            // pattern becomes Wednesday 09:00–10:30. A span that crosses midnight keeps its
            // length.
            var firstOccurrenceDate = this.currentRecurrence.CalculateOccurrenceDate(1);
            var duration = this.EndDate - this.StartDate;
            this.StartDate = firstOccurrenceDate.Date.Add(this.StartDate.TimeOfDay);
            this.EndDate = this.StartDate.Add(duration);
        }

        private ListItems GetPatternTypeListItems()
        {
            // Offers None only to items that are not occurrences. Every PatternType value is
            // captioned with the item text of its pattern dimension, and the user-defined entry
            // comes last.
            var listItems = new ListItems(false);
            if (!this.IsOccurrence)
            {
                listItems.Add(PatternTypeNone, this.Portal.Translation.GetFieldCurrentCaption("Recurrence.None"));
            }

            foreach (PatternType patternType in Enum.GetValues(typeof(PatternType)))
            {
                listItems.Add(
                    patternType,
                    this.Portal.Cache.GetItemTextMedium(this.Portal.GetItemIDbyGUID(RecurrenceFactory.ConverPatternTypeToGuid(patternType))));
            }

            listItems.Add(PatternTypeUserDefined, this.Portal.Translation.GetFieldCurrentCaption("Recurrence.UserDefined"));
            return listItems;
        }

        /// <summary>
        /// Adds the recurrence select to the script that opens the item. OnAfterOpen reads the
        /// result back under the table name the two helpers share, built from the appointment id.
        /// </summary>
        public static void OnOpenItemInternal(long itemID, BusinessObjectInfo boi, DBScript dbs)
        {
            AppointmentRecurrenceInfo.AddSelectByAppointmentId(dbs, itemID);
        }

        /// <summary>
        /// When the opened appointment belongs to a recurrence, the loaded pattern becomes both the
        /// original and, as a clone, the current pattern.
        /// </summary>
        protected override void OnAfterOpen(ResultSet rs)
        {
            base.OnAfterOpen(rs);
            this.originalRecurrence = AppointmentRecurrenceInfo.CreateFromResultSet(this.Portal, rs, this.ID);
            if (this.originalRecurrence != null)
            {
                this.SetOriginalRecurrence(this.originalRecurrence.Pattern);
            }
        }

        public static void OnAddActionsMenu(SharedActions sharedactions, long itemID, BusinessObjectInfo boi)
        {
            // Turns off the default property-change actions and offers only the show-time-as
            // change in the action menu.
            if (sharedactions.MenuItem.get_KeyExists("propertychange"))
            {
                sharedactions.MenuItem["BW2@AddPropertyChangeActions"] = false;
                var menuItem = sharedactions.MenuItem.get_Item("propertychange");
                var directionPropertyChangeActions = new[]
                                                     {
                                                         new PropertyChangeActionInfo(
                                                             "Activity_ShowTimeAs_Dimension_ID",
                                                             PropertyChangeActionInfo.ExpansionMode.None, false)
                                                     };
                sharedactions.AddPropertyChangeActions(menuItem, itemID, boi, directionPropertyChangeActions);
            }
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None)]
        public void ShowAddress()
        {
            // Builds a map query from the Location property and opens it through the shell, so the
            // system's default handler shows it.
            var url = new GoogleMapsHttpQueryService(Portal)
                .GetGoogleMapsHttpQueryString(this, "Location");
            Process.Start(new ProcessStartInfo(url)
            {
                UseShellExecute = true,
                WindowStyle = ProcessWindowStyle.Normal
            });
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            // A new availability service is created on each layout; GetConflictingAppointments
            // creates one itself when no layout happened.
            this.appointmentAttendeeAvailabilityService =
                new AppointmentAttendeeAvailabilityService(Portal);

            // The list is optional in the layout; when present, its double-click handler is
            // attached here and removed in OnDispose.
            if (this.Host["ListAvailableTimes"] is List list)
            {
                this.listAvailableTimes = list;
                this.listAvailableTimes.RowDoubleClick += OnAvailableTimesDoubleClick;
            }

            // Booking fields are filled through ManagedValue with change events suppressed, so
            // filling them does not trigger the write-back in OnPropertyChanged.
            var booking = this.appointmentBookingSource.AppointmentBooking;
            if (booking != null)
            {
                try
                {
                    SuppressPropertyChanged = true;
                    foreach (var propertyValue in AppointmentBookingProperties)
                    {
                        this.Properties[propertyValue.Key].ManagedValue = propertyValue.Value.ValueProvider(booking);
                    }
                }
                finally
                {
                    SuppressPropertyChanged = false;
                }
            }
        }

        private void OnAvailableTimesDoubleClick(object key)
        {
            // Each row key is the slot's DateTimeInterval. The empty interval belongs to the "no
            // available time found" row and is ignored. Setting the dates raises property changes,
            // which reload the list for the new slot.
            var selectedDateTimeInterval = (DateTimeInterval)key;
            if (selectedDateTimeInterval.IsEmpty)
            {
                return;
            }

            this.StartDate = selectedDateTimeInterval.Start;
            this.EndDate = selectedDateTimeInterval.End;
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // Once these controllers are stored, the attendee and resource collections read their
            // current lists from them instead of from the database.
            var attendeeInputController = new AppointmentEmailTagInputController(this, "TagInputControlAttendees");
            attendeeInputController.SetAttendees(this.attendees.CurrentAttendees);
            this.appointmentAttendeeInputController = attendeeInputController;

            var resourceInputController = new AppointmentResourceTagInputController(this, "TagInputControlResources");
            resourceInputController.SetResources(this.resources.CurrentResources);
            this.appointmentResourceInputController = resourceInputController;
            // Runs after both controllers exist, so the list is computed from the attendees shown
            // in the control.
            this.UpdateAvailableTimes();

            var booking = this.appointmentBookingSource.AppointmentBooking;
            // The booking page is shown only for appointments that have an online booking, and a
            // booking also adds a history entry describing who booked and when.
            var pageAppointmentBooking = Host.get_Page("ContainerKeyDataInfo", "pageAppointmentBooking");
            if (pageAppointmentBooking != null)
            {
                pageAppointmentBooking.Visible = booking != null;
            }

            if (booking != null)
            {
                var description = new LocalizableMessage(
                    "AppointmentBookingHistoryEntry",
                    "Booked online on [{bookingDate:d}] at [{bookingDate:t}] by [{firstName}] [{lastName}] [{email}]");
                description.SetDateTime("bookingDate", booking.BookingDate);
                description.SetString("firstName", booking.FirstName);
                description.SetString("lastName", booking.LastName);
                description.SetString("email", booking.Email);
                this.Host.AddHistoryEntry("AppointmentBooking", description, "website");
            }

            // Runs last so that the tag input controls created above can be made read-only as
            // well.
            this.SetReadOnly();
        }

        private void LoadAvailableTimes()
        {
            // Clears the list before anything else, so stale slots disappear even when no
            // employees are found.
            this.listAvailableTimes.abf.Clear();
            this.listAvailableTimes.Refresh();
            var employeeIds = this.attendees.AllEmployeeIds;
            if (!employeeIds.Any())
            {
                return;
            }
            // The continuation runs on the UI synchronization context. It leaves the list alone
            // when the item was closed or lost its host while the query ran.
            this.GetAvailableTimesAsync(employeeIds, this.GetMasterItemID()).ContinueWith(t =>
            {
                // preventing possible exception if browser call is in fly with each this method and it is needed to refresh the UI
                // called when user double-clicks on available time
                if (IsClosed || this.Host == null)
                {
                    return;
                }

                try
                {
                    var availableTimes = this.listAvailableTimes.abf;
                    availableTimes.Clear();

                    // Holds at most three intervals, because GetAvailableTimesAsync takes only
                    // that many.
                    var firstThreeResults = t.Result;

                    if (firstThreeResults.Any())
                    {
                        foreach (var availableTime in firstThreeResults)
                        {
                            availableTimes.Add(availableTime, $"{availableTime.Start:g} - {availableTime.End:g}");
                        }
                    }
                    else
                    {
                        // An empty result shows a single message row keyed by
                        // DateTimeInterval.Empty, which the double-click handler ignores.
                        availableTimes.Add(DateTimeInterval.Empty, this.Portal.Translation.GetFieldCurrentCaption("AppointmentAttendeeConflict.NoAvailableTimeFound"));
                    }
                    this.listAvailableTimes.Refresh();
                }
                catch
                {
                    // postponed exception for possibly closing this while the call is in fly
                }
            }, TaskScheduler.FromCurrentSynchronizationContext());
        }

        private async Task<DateTimeInterval[]> GetAvailableTimesAsync(IEnumerable<long> employeeIds, long masterAppointmentId)
        {
            // Runs the availability query off the UI thread. StartDate and EndDate are read when
            // the task runs, not when it is started.
            return await Task.Run(() => this.appointmentAttendeeAvailabilityService.GetAvailableTimes(StartDate, EndDate, employeeIds, masterAppointmentId).Take(3).ToArray());
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // When the item is read-only and the user is neither an admin nor has read-write
            // protection, the key data container is lowered to read protection instead of being
            // hidden.
            if (string.Equals(e.Name, "CheckContainerVisibility", StringComparison.InvariantCultureIgnoreCase)
                && string.Equals(e.get_StringArgument("ContainerName"), "ContainerKeyDataInfo", StringComparison.InvariantCultureIgnoreCase)
                && this.ReadOnly && !this.Portal.User.IsAdmin && ((RoleProtector.ProtectionLevel)e["ProtectionLevel"]) != RoleProtector.ProtectionLevel.ReadWrite)
            {
                // do not allow hiding key data container completely for non-exclusive access 
                e["ProtectionLevel"] = RoleProtector.ProtectionLevel.Read;
            }

            // Forwards every control event to both tag input controllers once they exist.
            this.appointmentAttendeeInputController?.OnControlEvent(sender, e);
            this.appointmentResourceInputController?.OnControlEvent(sender, e);

            // Only solution developers get the "show recurrence" entry, and only on the pattern
            // description popup of an occurrence.
            if (this.Portal.User.IsSolutionDeveloper && this.IsOccurrence)
            {
                if (e is InputControl.ShowPopupMenu ctrlPopup
                    && string.Equals(ctrlPopup.PropertyName, PatternDescriptionPropertyName, StringComparison.InvariantCultureIgnoreCase))
                {
                    ctrlPopup.MenuBar.AddSeparator();
                    ctrlPopup.MenuBar.Add(this.Menus[ShowRecurrenceMenuKey]);
                }
            }
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            // The key comparison ignores case; any other key is left to the base class.
            if (string.Equals(ShowRecurrenceMenuKey, Key, StringComparison.InvariantCultureIgnoreCase))
            {
                this.ShowRecurrence();
            }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            switch (sender.Name)
            {
                // Turning all-day on truncates both dates to midnight. Those writes raise date
                // changes, which refresh the available times.
                case "Activity_IsAllDay":
                    if (this.IsAllDay)
                    {
                        this.StartDate = this.StartDate.Date;
                        this.EndDate = this.EndDate.Date;
                    }
                    this.SetPrePostProcessingReadOnly();
                    break;
                case "Activity_DateStart":
                case "Activity_DateEnd":
                    this.UpdateAvailableTimes();
                    break;
                case "Activity_PreProcessingType_Dimension_ID":
                case "Activity_PostProcessingType_Dimension_ID":
                    this.SetPrePostProcessingReadOnly();
                    break;
                case "Activity_CreatedAsParticipant":
                    this.SetReadOnly();
                    break;
                case PatternTypePropertyName:
                    this.OnPatternTypeChanged(sender.ValueAsInt32);
                    break;
                // Choosing the private show-as value also sets the security dimension to private;
                // choosing another value leaves security unchanged.
                case "Activity_ShowTimeAs_Dimension_ID":
                    if (sender.ValueAsInt64 == Nortavex.Business.Constants.Activities.Dimensions.AppointmentShowAsPrivate.Id)
                    {
                        this.Properties["Activity_Private_Dimension_ID"].Value = Nortavex.Business.Constants.Common.Dimensions.SecurityPrivate.Id;
                    }
                    break;
            }

            // Booking fields are reverted to the booking's value after any edit, under suppression
            // so the revert does not fire again.
            if (AppointmentBookingProperties.ContainsKey(sender.Name))
            {
                try
                {
                    SuppressPropertyChanged = true;
                    var booking = this.appointmentBookingSource.AppointmentBooking;
                    sender.Value = AppointmentBookingProperties[sender.Name].ValueProvider(booking);
                }
                finally
                {
                    SuppressPropertyChanged = false;
                }
            }
        }

        private void OnPatternTypeChanged(long patternDimensionId)
        {
            // None is refused for an appointment that already has a recurrence id; otherwise it
            // removes the pattern.
            if (patternDimensionId == PatternTypeNone)
            {
                if (this.RecurrenceId != 0)
                {
                    throw new InvalidOperationException("Appointment is an occurrence. Pattern cannot be set to None");
                }

                this.SetRecurrence(null);
                return;
            }

            // User-defined opens the pattern dialog. It is seeded with the current pattern,
            // rebuilt from the current start date and times, or with a default daily pattern when
            // there is none.
            if (patternDimensionId == PatternTypeUserDefined)
            {
                var recurrencePatternDialog =
                    (RecurrencePatternDialog)this.CreateItem(Nortavex.Business.Constants.Common.Objects.RecurrencePatternDialog.Guid, false);
                try
                {
                    recurrencePatternDialog.Recurrence = this.currentRecurrence?.Create(
                                                             this.StartDate.Date,
                                                             this.currentRecurrence.EffectiveEndDate,
                                                             this.StartDate.TimeOfDay,
                                                             this.EndDate.TimeOfDay)
                                                         ?? this.GetDefaultRecurrence(PatternType.Daily);

                    if (recurrencePatternDialog.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        this.SetRecurrence(recurrencePatternDialog.Recurrence);
                    }
                    else
                    {
                        // On cancel, the pattern type is set back to the current pattern's type
                        // (or None) under suppression, so this handler does not run again.
                        var suppressPropertyChanged = this.SuppressPropertyChanged;
                        try
                        {
                            this.SuppressPropertyChanged = true;
                            Properties[PatternTypePropertyName].Value =
                                this.currentRecurrence != null ? (int)currentRecurrence.PatternType : PatternTypeNone;
                        }
                        finally
                        {
                            this.SuppressPropertyChanged = suppressPropertyChanged;
                        }
                        // discard changes => do not refresh pattern info
                    }
                }
                finally
                {
                    // The dialog item is closed whether the user confirmed, cancelled or an
                    // exception occurred.
                    BusinessItem.CloseItemIfOpen(recurrencePatternDialog);
                }

                return;
            }

            // Any other value builds the default pattern of that type from the current dates.
            this.SetRecurrence(this.GetDefaultRecurrence((PatternType)patternDimensionId));
        }

        protected override void OnSyncUIState(BusinessProperty reason)
        {
            base.OnSyncUIState(reason);
            // A null reason means a full UI sync; the time inputs are disabled for all-day
            // appointments.
            if (reason == null
                || string.Equals(reason.Name, "Activity_IsAllDay", StringComparison.InvariantCultureIgnoreCase))
            {
                foreach (var name in new[] { "InputTimeStart", "InputTimeEnd" })
                {
                    var control = this.Host[name];
                    if (control != null)
                    {
                        control.Enabled = !this.IsAllDay;
                    }
                }
            }
        }

        protected override void OnCheckForSave(ref bool DontSave, ref bool Cancel)
        {
            base.OnCheckForSave(ref DontSave, ref Cancel);
            // Attendee and resource edits are not item properties, so a save is forced when either
            // list differs from its loaded state.
            if (this.attendees.HasChanged || this.resources.HasChanged)
            {
                // For Appointment item type, the user cannot change when it does not wish to save an item
                DontSave = false;
            }
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);
            // Occurrences must start and end on the same calendar day.
            if (this.IsOccurrence)
            {
                if (this.StartDate.Date < this.EndDate.Date)
                {
                    throw new LocalizableException("MultipleDaysRecurrencesAppointmentsError");
                }
            }

            // An item with no stored recurrence id takes its current start as its original start.
            // The check below then requires every saved appointment to have an original start.
            if (this.Properties["Activity_Recurrence_ID"].IsEmpty)
            {
                // if it is a new appointment or appointment start was changed
                if (this.ID == 0 || this.Properties["Activity_DateStart"].HasChanged)
                {
                    // set original start date
                    this.Properties["CalendarActivity_DateOriginalStart"].Value = this.StartDate;
                }
            }

            if (this.Properties["CalendarActivity_DateOriginalStart"].IsEmpty)
            {
                throw new BW2CancelledException("Original start date is empty");
            }

            // Blocks the save when a non-API user changed a property that only the Google Calendar
            // side may change.
            if (this.ChangedNotEditablePropertiesForGoogleAppointmentsByUser())
            {
                // Properties that are read only for Google appointments must not be changed by the user
                throw new BW2CancelledException("GoogleAppointmentChangeError");
            }

            if (!this.IsAttendeeAppointment)
            {
                // An empty organizer email is filled from the assignee's medium text and email
                // address before the model is built.
                if (this.Properties["CalendarActivity_OrganizerEmail"].IsEmpty)
                {
                    this.Properties["CalendarActivity_OrganizerName"].ManagedValue = this.Portal.Cache.GetItemTextMedium(this.AssigneeUniqueId.Id);
                    this.Properties["CalendarActivity_OrganizerEmail"].ManagedValue = ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(this.AssigneeUniqueId);
                }

                IReadOnlyList<EmployeeCalendarInterval> conflictingInterals;
                // Conflicts are checked only for non-occurrences when the flag is on. A visible
                // item lets the user confirm through the conflict wizard, and a hidden item throws
                // with the conflicting intervals instead.
                if (this.CheckConflictsOnSave && !this.IsOccurrence)
                {
                    conflictingInterals = this.GetConflictingAppointments();
                    if (conflictingInterals.Any())
                    {
                        if (this.Visible)
                        {
                            var wizard = (AppointmentAttendeeConflictWizard)CreateItem(Nortavex.Business.Constants.Activities.Objects.AppointmentAttendeeConflictWizard.Guid, false);
                            wizard.StartDate = StartDate;
                            wizard.EndDate = EndDate;
                            wizard.SetAppointmentAttendees(this.attendees.AllEmployeeIds);
                            wizard.SetConflictingAppointments(conflictingInterals);

                            if (wizard.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                            {
                                throw new BW2CancelledByUserException("UserCancelledAction");
                            }
                        }
                        else
                        {
                            throw new AppointmentConflictException("Conflicts with appointments on [" +
                                                                   string.Join(", ",
                                                                       conflictingInterals.Select(i => i.Interval)) +
                                                                   "]");
                        }
                    }
                }

                // A saved occurrence opened without recurrence data loads its recurrence here, so
                // the model and the exception check have a baseline.
                if (this.originalRecurrence == null && this.RecurrenceId != 0)
                {
                    this.originalRecurrence = AppointmentRecurrenceInfo.LoadByRecurrenceId(Portal, this.RecurrenceId);
                }
                AppointmentModel model = null;
                // The mode is chosen once; a value already set, as by ToRecurrence, is kept.
                if (!this.occurrenceUpdateMode.HasValue)
                {
                    model = this.CreateModel();
                    this.occurrenceUpdateMode = this.GetOccurrenceUpdateMode(model);
                }

                // Evaluated after the baseline is loaded, because IsRecurrenceException depends on
                // it.
                this.Properties["Activity_IsRecurrenceException"].ManagedValue = this.IsRecurrenceException;

                // Updating the whole recurrence rebuilds the pattern with its start and end date
                // and this item's times, then moves the item to the first occurrence. For example,
                // an occurrence changed to 14:00–15:00 makes every occurrence 14:00–15:00. For an
                // existing recurrence, the user is first warned and may cancel.
                if (occurrenceUpdateMode == OccurrenceUpdateMode.Recurrence)
                {
                    if (this.RecurrenceId != 0 && this.Ask(OkCancelResult.Ok, "Appointment.DeleteRecurrenceWarning") == OkCancelResult.Cancel)
                    {
                        throw new BW2CancelledByUserException("UserCancelledAction");
                    }

                    this.currentRecurrence = this.currentRecurrence.Create(
                        this.currentRecurrence.StartDate,
                        this.currentRecurrence.EffectiveEndDate,
                        this.StartDate.TimeOfDay,
                        this.EndDate.TimeOfDay);
                    this.SetDatesAsFirstOccurrence();
                }

                // An occurrence moved to another day must stay between its neighbours; moving it
                // within the same day skips the check.
                if (occurrenceUpdateMode == OccurrenceUpdateMode.Occurrence && this.RecurrenceId != 0)
                {
                    // check that occurrence stays between the previous and the next occurrence
                    if (StartDate.Date != OriginalStartDate.Date)
                    {
                        AssertOccurrenceBetweenPreviousAndNextOccurrences();
                    }
                }
            }

            // Attendee appointments must match their master's inherited values, and a saved one
            // may not change its assignee.
            if (this.IsAttendeeAppointment)
            {
                this.AssertAttendeeAppointmentInheritsMasterPropertyValues();
                if (this.ID != 0 && this.Properties["Activity_AssignedTo_Personnel_ID"].HasChanged)
                {
                    throw new BW2CancelledException("AppointmentAttendee.PropertyChangeRestriction");
                }
            }

            if (this.IsAllDay)
            {
                // An all-day appointment must start and end exactly at midnight, or the save is
                // cancelled.
                if (this.StartDate.TimeOfDay != TimeSpan.Zero || this.EndDate.TimeOfDay != TimeSpan.Zero)
                {
                    throw new BW2CancelledException($"All day appointment start and end dates cannot have time component: [{StartDate:g}, {EndDate:g}]");
                }
            }
        }

        private bool ChangedNotEditablePropertiesForGoogleAppointmentsByUser()
        {
            // Applies only to Google Calendar appointments edited by non-API users; it reports
            // whether any changed property is in the Google-only set.
            if (this.ActivitySource == ActivitySource.Google && !this.Portal.User.IsAPIUser)
            {
                return this.Properties.GetProperties()
                    .Any(c => c.HasChanged && editableOnlyFromGoogleCalendarProperties.Contains(c.Name));
            }

            return false;
        }

        private void AssertAttendeeAppointmentInheritsMasterPropertyValues()
        {
            // Attendee appointments that have a calendar UID are checked against their own
            // original values. For saved items not updated externally, any changed inherited
            // property without a change exception throws, and the message reports the original
            // value as the master value.
            if (!string.IsNullOrEmpty(this.Properties["CalendarActivity_CalendarUID"].ValueAsString))
            {
                if (this.ID != 0 && !this.attendeeExternalMasterUpdate)
                {
                    foreach (var inheritedProperty in AttendeeAppointmentInheritedMasterProperties)
                    {
                        if (!inheritedProperty.HasChangeException && this.Properties[inheritedProperty.Name].HasChanged)
                        {
                            var errorMessage = new LocalizableMessage(
                                "AppointmentAttendee.PropertyChangeRestriction.ValueDifference",
                                "Attendee appointment property [{propertyName}] has a value of [{value}] that differs from master appointment [{masterValue}]");
                            errorMessage.SetTranslation(
                                "propertyName",
                                inheritedProperty.Name);
                            errorMessage.SetString(
                                "value",
                                this.Properties[inheritedProperty.Name].Value?.ToString() ?? string.Empty);
                            errorMessage.SetString(
                                "masterValue",
                                this.Properties[inheritedProperty.Name].OriginalValue?.ToString() ?? string.Empty);
                            throw new LocalizableException(errorMessage);
                        }
                    }
                }
            }
            else
            {
                // Attendee appointments without a UID need a master id. They are compared only
                // when an inherited property or the assignee changed.
                if (this.Properties["Activity_Master_Activity_ID"].IsEmpty)
                {
                    throw new InvalidOperationException("Cannot create attendee appointment without master");
                }

                if (!this.AffectsExistingAttendees)
                {
                    return;
                }

                // The comparison needs the master as the parent item, and the parent's ID must
                // match the stored master id; otherwise the save is cancelled.
                if (this.Parent is not Appointment masterAppointment)
                {
                    throw new BW2CancelledException("AppointmentAttendee.PropertyChangeRestriction");
                }

                if (masterAppointment.ID != this.GetMasterItemID())
                {
                    throw new BW2CancelledException("AppointmentAttendee.PropertyChangeRestriction");
                }

                // Every inherited property, including those with a change exception, must equal
                // the master's value exactly.
                foreach (var inheritedProperty in AttendeeAppointmentInheritedMasterProperties)
                {
                    if (!object.Equals(
                            this.Properties[inheritedProperty.Name].Value,
                            masterAppointment.Properties[inheritedProperty.Name].Value))
                    {
                        var errorMessage = new LocalizableMessage(
                            "AppointmentAttendee.PropertyChangeRestriction.ValueDifference",
                            "Attendee appointment property [{propertyName}] has a value of [{value}] that differs from master appointment [{masterValue}]");
                        errorMessage.SetTranslation(
                            "propertyName",
                            inheritedProperty.Name);
                        errorMessage.SetString(
                            "value",
                            this.Properties[inheritedProperty.Name].Value?.ToString() ?? string.Empty);
                        errorMessage.SetString(
                            "masterValue",
                            masterAppointment.Properties[inheritedProperty.Name].Value?.ToString() ?? string.Empty);
                        throw new LocalizableException(errorMessage);
                    }
                }
            }
        }

        private AppointmentModel CreateModel()
        {
            // The recurrence model is built only when a baseline pattern is known. Its assignee
            // comes from the recurrence's captured personnel value when there is one, and from
            // this item otherwise.
            Model.RecurrenceModel recurrenceModel = null;
            if (this.originalRecurrence != null)
            {
                // Recurrence may not exist, because recurrence is created after commands are executed.
                var assigneeUniqueId = this.AssigneeUniqueId;
                if (this.originalRecurrence.PropertyValues != null
                    && this.originalRecurrence.PropertyValues.TryGetValue("Activity_AssignedTo_Personnel_ID",
                        out var personnelIdValue))
                {
                    assigneeUniqueId =
                        new ItemUniqueId(Convert.ToInt64(personnelIdValue), Nortavex.Business.Constants.Organization.Objects.Employee.Id);
                }
                recurrenceModel = new Model.RecurrenceModel(
                    new ItemUniqueId(this.RecurrenceId, Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id),
                    assigneeUniqueId,
                    this.originalRecurrence.Pattern);
            }

            // when attendee appointment, the required delete processing and delete notification commands will be created 
            // for attendee appointments that are not persisted
            var model = new AppointmentModel(
                recurrenceModel,
                this.ID == 0 ? this.originalRecurrence?.Attendees?.ToArray() : this.attendees.OriginalAttendees.ToArray(),
                this.ID == 0 ? this.originalRecurrence?.Resources?.ToArray() : this.resources.OriginalResources.ToArray()
            )
            {
                Id = this.UniqueId,
                AssigneeId = this.AssigneeUniqueId,
                IsAttendeeAppointment = this.IsAttendeeAppointment,
                RecurrenceUpdatePropertiesHaveChanged = this.RecurrenceUpdatePropertiesHaveChanged
            };

            // The model gets the original dates first and the current ones afterwards, so it can
            // compute what moved. The current pattern, attendees and resources are set last.
            model.SetDates(
                Convert.ToDateTime(Properties["Activity_DateStart"].OriginalValue),
                Convert.ToDateTime(Properties["Activity_DateEnd"].OriginalValue),
                this.OriginalStartDate);

            model.UpdateDates(this.StartDate, this.EndDate);
            model.SetRecurrencePattern(this.currentRecurrence);
            model.SetAttendees(this.attendees.CurrentAttendees);
            model.SetResources(this.resources.CurrentResources);

            return model;
        }

        private OccurrenceUpdateMode GetOccurrenceUpdateMode(AppointmentModel model)
        {
            // A non-interactive session always updates a single occurrence. Outside a new item,
            // the model must allow that mode, or the save fails.
            if (this.ID == 0 && !this.Application.Interactive)
            {
                return OccurrenceUpdateMode.Occurrence;
            }

            var availableModes = model.GetOccurrenceUpdateMode().ToArray();
            if (!this.Application.Interactive)
            {
                if (!availableModes.Contains(OccurrenceUpdateMode.Occurrence))
                {
                    throw new InvalidOperationException(
                        "This update action doesn't support OccurrenceUpdateMode.Occurrence mode. Only OccurrenceUpdateMode.Occurrence mode is available for non-interactive client.");
                }

                return OccurrenceUpdateMode.Occurrence;
            }

            // With one allowed mode there is nothing to ask. With several, the user picks one, the
            // first being the default, and cancelling aborts the save.
            if (availableModes.Count() == 1)
            {
                return availableModes.First();
            }

            var occurrenceUpdateMode = OccurrenceUpdateModeDialog.AskOccurrenceUpdateMode(this, availableModes, availableModes.First());
            if (!occurrenceUpdateMode.HasValue)
            {
                throw new BW2CancelledByUserException("UserCancelledAction");
            }

            return occurrenceUpdateMode.GetValueOrDefault();
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            // Only master appointments build commands. It requires OnBeforeSave to have set the
            // mode, and the mode is cleared before the commands run so the next save asks again.
            base.OnSaveInternal(dbs, propertyResolver);
            if (!this.IsAttendeeAppointment)
            {
                this.AssertMasterId();

                var model = this.CreateModel();
                var commands = new AppointmentCommandBuilder().Build(model, this.occurrenceUpdateMode.Value);

                this.occurrenceUpdateMode = null;

                new AppointmentCommandExecutor(this.Portal).ExecuteCommands(
                    dbs,
                    propertyResolver,
                    this,
                    commands);
            }

            // A new occurrence records a block date for its original start in the recurrence,
            // together with its new dates.
            if (this.IsOccurrence && this.ID == 0)
            {
                var recurrenceAppointmentId = new ItemUniqueId(
                    this.RecurrenceId,
                    Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id);
                var recurrenceBlockDatesService = new RecurrenceBlockDatesService(this.Portal);
                if (!recurrenceAppointmentId.IsEmpty)
                {
                    if (!propertyResolver.ContainsKey("Activity_Recurrence_ID"))
                    {
                        // parent was opened and updated directly, not by any other method - block date
                        recurrenceBlockDatesService.BlockDate(
                            dbs,
                            this.OriginalStartDate,
                            recurrenceAppointmentId,
                            this.UniqueId,
                            this.StartDate,
                            this.EndDate);
                    }
                }
                else if (this.IsAttendeeAppointment)
                {
                    recurrenceAppointmentId = new ItemUniqueId(0, Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id, ((ResolveID)Properties["Activity_Recurrence_ID"].Value).InValue);
                    recurrenceBlockDatesService.BlockDate(
                       dbs,
                       this.OriginalStartDate,
                       recurrenceAppointmentId,
                       this.UniqueId,
                       this.StartDate,
                       this.EndDate);
                }
            }

            if (this.IsAttendeeAppointment)
            {
                var invitationStatusProperty = this.Properties["CalendarActivity_InvitationStatus_Dimension_ID"];
                // A change of the attendee's invitation status to anything but pending queues a
                // reply event. The reply sender is resolved from the invitation email, and the
                // reply comment goes with it.
                if (invitationStatusProperty.HasChanged && invitationStatusProperty.ValueAsInt64 != Nortavex.Business.Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id)
                {
                    var email = new EmailAccountInfoProvider(
                        this.Portal,
                        EmailFormat.PlainText,
                        EmailPurpose.NewEmail,
                        null,
                        this.AssigneeUniqueId).
                        GetReplySender(EMailIntegration.SplitEmailAddresses(this.Properties["CalendarActivity_InvitationEmail"].ValueAsString));

                    var attendee = new AppointmentAttendee(
                        this.UniqueId,
                        new ItemUniqueId(
                            this.GetMasterItemID(),
                            Nortavex.Business.Constants.Activities.Objects.Appointment.Id),
                        this.AssigneeUniqueId,
                        email,
                        invitationStatusProperty.ValueAsInt64);

                    this.appointmentAttendeeEventService.Value.QueueAppointmentInvitationStatusUpdatedToDBScript(
                        dbs,
                        this,
                        attendee,
                        invitationStatusProperty.ValueAsInt64.ParseParticipantStatus(),
                        this.attendeeeReplyCustomText);
                }
            }

            // A saved master appointment with a booking queues a booking update when its start or
            // end changed.
            if (!this.IsAttendeeAppointment && this.ID != 0 && this.StartEndDatesChanged && this.appointmentBookingSource.AppointmentBooking != null)
            {
                this.bookingEventService.Value.QueueAppointmentUpdatedToDBScript(dbs, this.appointmentBookingSource.AppointmentBooking, this);
            }

            // Fresh collections and a cleared baseline make the next change comparison start from
            // the saved state.
            this.attendees = new AppointmentAttendeeCollection(this);
            this.resources = new AppointmentResourceCollection(this);
            this.originalRecurrence = null;
        }

        public override void DeleteWithQuestion()
        {
            // Attendee appointments cannot be deleted on their own. A master with attendees asks
            // first, and answering No ends the method without deleting.
            if (this.IsAttendeeAppointment)
            {
                throw new BW2CancelledException("AppointmentAttendee.DeleteRestriction");
            }
            if (this.attendees.CurrentAttendees.Any()
                && this.Ask(YesNoResult.Yes, "Appointment.HasParticipantsDeleteAnyway", "Appointment.HasParticipantsDeleteAnywayTitle") == YesNoResult.No)
            {
                return; // follow algorithm as Browser.BusinessItem base call
            }

            // For occurrences the user picks a single occurrence or this and the following ones.
            // The second choice bypasses the base delete, and cancelling does nothing.
            if (this.IsOccurrence)
            {
                var mode = OccurrenceUpdateModeDialog.AskOccurrenceUpdateMode(
                    this,
                    new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences },
                    OccurrenceUpdateMode.Occurrence);
                if (!mode.HasValue)
                {
                    return;
                }

                if (mode.Value == OccurrenceUpdateMode.ThisAndFutureOccurrences)
                {
                    this.DeleteThisAndFutureOccurrences();
                    return;
                }
            }

            base.DeleteWithQuestion();
        }

        public void DeleteThisAndFutureOccurrences()
        {
            // Builds delete commands from the current model and executes them immediately in a
            // separate transactional script without a property resolver.
            var model = this.CreateModel();
            var commands = new AppointmentCommandBuilder().BuildDelete(model, OccurrenceUpdateMode.ThisAndFutureOccurrences);

            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                new AppointmentCommandExecutor(this.Portal).ExecuteCommands(
                    dbs,
                    null,
                    this,
                    commands);
                dbs.Execute();
            }
        }

        public static void OnDeleteItem(long itemID, BusinessObjectInfo bOI, DeleteInfo deleteInfo)
        {
            // Unchecked and hard deletes skip every check and cascade below and go straight to the
            // base delete.
            if (deleteInfo.IsDeletingUnchecked || deleteInfo.HardDelete)
            {
                ReflectionInfo.InvokeBaseClass();
                return;
            }

            // The source is read from the database, because this static handler has no loaded
            // item.
            var activitySource = Convert.ToInt32(deleteInfo.Portal.GetSQLValue(
                $@"SELECT CalendarActivity_Source
FROM twofCalendarActivities
WHERE CalendarActivity_ID = {itemID}"));

            if (activitySource == (int)ActivitySource.Google && !deleteInfo.Portal.User.IsAPIUser)
            {
                throw new LocalizableException("GoogleAppointmentDeleteError");
            }

            // The organizer row is the one whose master id equals its own id. Unless the master's
            // delete set the custom item, only the organizer's own appointment may be deleted,
            // which also requires that row to exist.
            var attendees = LoadAllAttendees(deleteInfo.Portal, itemID);
            var organizer = attendees.Where(x => x.MasterUniqueId == x.UniqueId).SingleOrDefault();
            var participants = attendees.Where(x => !x.Equals(organizer)).ToList();

            if (organizer?.UniqueId.Id != itemID && deleteInfo.get_CustomItem(DeleteByMasterAppointment) == null)
            {
                throw new BW2CancelledException("AppointmentAttendee.DeleteRestriction");
            }

            if (organizer?.UniqueId.Id == itemID)
            {
                if (participants.Any())
                {
                    // Deleting the whole recurrence skips the per-appointment deleted notices. The
                    // custom item is set before the participants are deleted, so their own
                    // OnDeleteItem calls pass the check above, and a force delete is passed on to
                    // each one.
                    if (deleteInfo.get_CustomItem("deletingrecurrence") == null)
                    {
                        var appointmentEvents = AppointmentAttendeeEventSource.GetByAppointmentId(deleteInfo.Portal, itemID);
                        ContainerFactory.GetItem<IAppointmentAttendeeEventService>().QueueAppointmentDeletedToDBScript(
                            deleteInfo.AdditionalDBScript,
                            appointmentEvents,
                            participants);
                    }

                    deleteInfo.set_CustomItem(DeleteByMasterAppointment, "1");
                    foreach (var participant in participants) // if custome item is set the do not delete attached calendar events
                    {
                        if (deleteInfo.IsForceDelete(itemID)) // forward force delete 
                        {
                            deleteInfo.SetForceDelete(participant.UniqueId.Id);
                        }

                        deleteInfo.DeleteItem(participant.UniqueId);
                    }
                }

                // A booked appointment queues a booking-deleted event and removes its booking row
                // in the same additional script.
                var booking = new AppointmentBookingSource(deleteInfo.Portal, itemID).AppointmentBooking;
                if (booking != null)
                {
                    var appointmentEvents = AppointmentAttendeeEventSource.GetByAppointmentId(deleteInfo.Portal, itemID);
                    ContainerFactory.GetItem<IBookingEventService>().QueueAppointmentDeletedToDBScript(
                        deleteInfo.AdditionalDBScript,
                        new ItemUniqueId(itemID, Nortavex.Business.Constants.Activities.Objects.Appointment.Id),
                        booking,
                        appointmentEvents);
                    deleteInfo.AdditionalDBScript.AddSQL($"DELETE FROM terpAppointmentBookings WITH (ROWLOCK) WHERE AppointmentBooking_Activity_ID = {itemID}");
                }
            }

            // Block dates are removed only when the delete comes from a recurrence; resource
            // reservations are always removed before the base delete.
            if (deleteInfo.get_CustomItem("deletingrecurrence") != null)
            {
                new RecurrenceBlockDatesService(deleteInfo.Portal).DeleteAppointmentBlockDate(deleteInfo.AdditionalDBScript, itemID);
            }
            DeleteResourceReservation(itemID, deleteInfo);
            ReflectionInfo.InvokeBaseClass();
        }

        public override void RestoreFromRecycleBin()
        {
            // Non-API users cannot restore Google Calendar appointments from the recycle bin.
            if (this.ActivitySource == ActivitySource.Google && !this.Portal.User.IsAPIUser)
            {
                throw new LocalizableException("GoogleAppointmentRestoreError");
            }
            base.RestoreFromRecycleBin();
        }

        private static void DeleteResourceReservation(long itemID, DeleteInfo deleteInfo)
        {
            // Finds the resource reservations made for this master appointment that are not
            // already in the recycle bin, and queues each one for deletion.
            var resourcesSql = $@"SELECT Activity_ID, Activity_BOID
FROM terpActivities
WHERE Activity_Master_Activity_ID = {itemID}
AND Activity_BOID = {Nortavex.Business.Constants.Activities.Objects.AppointmentResource.Id}
AND Activity_CreatedAsParticipant = 1 AND Activity_RecycleBin = 0";

            var resources = deleteInfo.Portal.GetTableNoCacheUpdate(resourcesSql).GetTableRows()
                .Select(r => new ItemUniqueId(Convert.ToInt64(r["Activity_ID"]), Convert.ToInt64(r["Activity_BOID"]))).ToList();
            foreach (var resource in resources)
            {
                deleteInfo.DeleteItem(resource.Id, resource.Boid);
            }
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None)]
        public void CreateAndShowAttendeeOccurrence()
        {
            // Allowed for unsaved items and attendee appointments. It opens the master recurrence
            // of this item's recurrence, creates and saves the occurrence on this item's date, and
            // then opens the attendee appointment that the save produced for this assignee.
            if (this.ID != 0 && !this.IsAttendeeAppointment)
            {
                throw new InvalidOperationException();
            }

            var masterRecurrenceId =
                Convert.ToInt64(this.Portal.GetSQLValue(
                    $"SELECT Recurrence_Master_Recurrence_ID FROM terpRecurrences WHERE Recurrence_ID = {this.RecurrenceId}"));
            var recurrenceAppointment = this.Portal.OpenTypedItem<RecurrenceAppointment>(
                masterRecurrenceId,
                Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id);

            try
            {
                var occurrence = recurrenceAppointment.CreateOccurrenceItem(this.StartDate.Date);

                try
                {
                    // A failed save cancels silently. The occurrence and the recurrence items are
                    // closed in finally blocks either way.
                    if (occurrence.Save())
                    {
                        var attendee = occurrence.Attendees.SingleOrDefault(x => x.RelatedItemUniqueId == this.AssigneeUniqueId);
                        var attendeeAppointment = this.Portal.OpenTypedItem<Appointment>(attendee.UniqueId.Id, attendee.UniqueId.Boid);
                        this.Close();
                        attendeeAppointment.Show();
                    }
                    else
                    {
                        throw new BW2CancelledException("");
                    }
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(occurrence);
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(recurrenceAppointment);
            }
        }

        /// <summary>
        /// Gets the paralel time records that conflict with this appointment. If the appointment is "attendee appointment" then all the paralel time records (by given attendee and master appointment) are returnes.
        /// </summary>
        private IReadOnlyList<EmployeeCalendarInterval> GetConflictingAppointments()
        {
            // Appointments that start in the past report no conflicts. Neither does an item that
            // was never laid out and whose dates did not change.
            if (this.StartDate < DateTime.Now)
            {
                return Array.Empty<EmployeeCalendarInterval>();
            }

            if (this.appointmentAttendeeInputController == null && !this.StartEndDatesChanged)
            {
                return Array.Empty<EmployeeCalendarInterval>();
            }

            // Uses the layout's availability service, or a new one for an item without a layout.
            // It checks the effective interval for all attendee employees plus the organizer,
            // passing the master id to the service.
            return (this.appointmentAttendeeAvailabilityService ?? new AppointmentAttendeeAvailabilityService(Portal))
                .GetEmployeeConflictingAppointments(
                    this.EffectiveInterval,
                    this.attendees.AllEmployeeIds,
                    this.GetMasterItemID());
        }

        public void UpdateInvitationStatus(CalendarInvitationParticipantStatus partStatus, string customText)
        {
            // Stores the participant status as its dimension and keeps the comment for the event
            // queued at save.
            this.Properties["CalendarActivity_InvitationStatus_Dimension_ID"].ManagedValue =
                partStatus.ToGuid();
            this.attendeeeReplyCustomText = customText;

            // The show-as value is derived from the status and the current show-as value; a
            // decline also clears the reminder.
            var showTimeAsDimensionId = partStatus.ToShowAsDimensionId(
                this.Properties["Activity_ShowTimeAs_Dimension_ID"].ValueAsInt64);
            this.Properties["Activity_ShowTimeAs_Dimension_ID"].ManagedValue = showTimeAsDimensionId;

            if (partStatus == CalendarInvitationParticipantStatus.Declined)
            {
                this.Properties["Activity_DateReminder"].ManagedValue = null;
            }
        }

        public void UpdateAttendeeAppointmentDates(DateTime startDate, DateTime endDate, bool isAllDay)
        {
            // Only attendee appointments take dates from an invitation, and identical dates are a
            // no-op.
            if (!this.IsAttendeeAppointment)
            {
                throw new InvalidOperationException(
                    "Updating dates through this method is supported only for attendee appointments");
            }


            if (startDate == this.StartDate && endDate == this.EndDate)
            {
                return;
            }

            // An attendee appointment that already has a master id refuses the change and reports
            // the current dates as the relevant invitation.
            if (this.GetMasterItemID() != 0)
            {
                LocalizableMessage localizableMessage = new LocalizableMessage("ErrorWhenChangingOutdatedInvitation", "You are using an outdated invitation. Use a new relevant invitation with the date of [[{startDate:g}]-[{endDate:g}]] and id: [{id}]");
                localizableMessage.SetDateTime("startDate", this.StartDate);
                localizableMessage.SetDateTime("endDate", this.EndDate);
                localizableMessage.SetId("id", this.ID);
                throw new LocalizableException(localizableMessage);
            }

            // this can happen when the update messages are processed with delay and another email was sent with relevant update message
            trace.Information0(
                $"Calendar invitation has other start/end time [{startDate:g}-{endDate:g}] as the existing appointment[{this.StartDate:g}-{this.EndDate:g}]. Updating appointment [{this.ID}]");
            this.StartDate = startDate;
            this.EndDate = endDate;
            this.IsAllDay = isAllDay;
            // Do not set Runtime_AttendeesChanged as Event.SequenceId for attendee appointments should 
            // not be changed when notification is sent
            attendeeExternalMasterUpdate = true;
        }

        public void SetAttendeeExternalMasterUpdate()
        {
            this.attendeeExternalMasterUpdate = true;
        }

        [CallableAction(CallableActionMode.None)]
        public void Accept()
        {
            // A null comment means the user cancelled; any other value, including an empty text,
            // sends the reply.
            string participantComment = OblaTec.BW2Browser.Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
            if (participantComment == null)
            {
                // user chose to cancel
                return;
            }
            this.ProcessInvitation(CalendarInvitationParticipantStatus.Accepted, participantComment);
        }

        [CallableAction(CallableActionMode.None)]
        public void Tentative()
        {
            // Same flow as Accept, with the tentative status.
            string participantComment = OblaTec.BW2Browser.Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
            if (participantComment == null)
            {
                // user chose to cancel
                return;
            }
            this.ProcessInvitation(CalendarInvitationParticipantStatus.Tentative, participantComment);
        }

        [CallableAction(CallableActionMode.None)]
        public void Reject()
        {
            // Same flow as Accept, with the declined status, which also clears the reminder.
            string participantComment = OblaTec.BW2Browser.Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
            if (participantComment == null)
            {
                // user chose to cancel
                return;
            }
            this.ProcessInvitation(CalendarInvitationParticipantStatus.Declined, participantComment);
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None)]
        public void ShowEmployeeCalendar()
        {
            if (this.IsAttendeeAppointment)
            {
                // employee calendar can be opened only from master appointment
                return;
            }

            // Works only after layout. A reserved item is saved and unlocked first, and the
            // calendar then gets each employee attendee with their attendee appointment id.
            if (this.appointmentAttendeeInputController != null)
            {
                if (this.Reserved)
                {
                    this.SaveAndUnlock();
                }
                var employeeAttendees = this.attendees.CurrentAttendees.Where(x => x.RelatedItemUniqueId.Boid == Nortavex.Business.Constants.Organization.Objects.Employee.Id).ToList();
                var modeData =
                    new CalendarInvitationModeData(this.ID, this.StartDate);
                foreach (var attendee in employeeAttendees)
                {
                    modeData.ParticipatingUserIDs.Add(attendee.RelatedItemUniqueId.Id);
                    modeData.SlaveAppointmentIDs.Add(attendee.UniqueId.Id);
                }

                var employeeCalendar = (CalendarView)this.CreateItem(Constants.Organization.Objects.CalendarView.Guid, false);
                employeeCalendar.InviationModeData = modeData;
                employeeCalendar.ShowDialog();
            }
        }

        private void ShowRecurrence()
        {
            // Does nothing when the item has no recurrence id.
            if (this.RecurrenceId != 0)
            {
                var recurrenceItem =
                    this.OpenItem(this.RecurrenceId, Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id);
                recurrenceItem.Show();
            }
        }

        [CallableAction(CallableActionMode.None)]
        public void CreateAppointmentCopy()
        {
            // The copy is detached from any master and recurrence and loses its participant flag,
            // so it opens as an independent master appointment.
            BusinessItem newAppointment = this.CreateItemCopy();
            newAppointment.Properties["Activity_Master_Activity_ID"].Value = null;
            newAppointment.Properties["Activity_Recurrence_ID"].Value = null;
            newAppointment.Properties["Activity_CreatedAsParticipant"].Value = null;
            newAppointment.Show();
        }

        [CallableAction(CallableActionMode.None)]
        public void CreateServiceFromAppointmentDuration()
        {
            // An unsaved appointment has no duration to book, so nothing is created.
            if (base.ID == 0)
            {
                return;
            }
            ContainerFactory.GetItem<ITimeRecordCreator>().CreateTimeRecord(new AppointmentTimeRecordSource(this));
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None)]
        public void SetReminder15m()
        {
            // Sets the reminder 15 minutes before the start.
            this.SetReminderBeforeStart(15);
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None)]
        public void Complete()
        {
            // Set before completing, so a reminder change made while completing does not count as
            // an occurrence change.
            reminderOccurrenceUpdate = true;
            this.MarkComplete();
        }

        public override bool IsStatusActive()
        {
            // Only the planned status counts as active.
            return Properties["Activity_Status_Dimension_ID"].ValueAsInt64 ==
                   Nortavex.Business.Constants.Activities.Dimensions.AppointmentStatusPlanned.Id;
        }

        public override string GetStatusCompletedGUID()
        {
            // Returns the GUID of the appointment's completed status.
            return Nortavex.Business.Constants.Activities.Dimensions.AppointmentStatusCompleted.Guid;
        }

        public override void Snooze(int minutes)
        {
            // Set before snoozing so the moved reminder does not count as an occurrence change.
            reminderOccurrenceUpdate = true;
            base.Snooze(minutes);
        }

        public override void DismissReminder()
        {
            // Set before dismissing so the cleared reminder does not count as an occurrence
            // change.
            reminderOccurrenceUpdate = true;
            base.DismissReminder();
        }

        [CallableAction(CallableActionMode.None)]
        public void ToRecurrence()
        {
            // Resets an occurrence to its pattern. A fresh occurrence is created at the original
            // start, and then, in one transaction, this item and its block date are deleted and
            // the fresh occurrence is saved with the occurrence mode preset.
            if (!this.IsOccurrence)
            {
                throw new InvalidOperationException("Only occurrence can be set back to a recurrence item");
            }

            var portal = this.Portal;
            var recurrence = portal.OpenTypedItem<RecurrenceAppointment>(this.RecurrenceId, Nortavex.Business.Constants.Activities.Objects.AppointmentRecurrence.Id);

            Appointment occurrence = null;

            try
            {
                try
                {
                    occurrence = recurrence.CreateOccurrenceItem(this.OriginalStartDate);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(recurrence);
                }

                // close this appointment first, then delete the occurrence and its block date
                // and save the newly created occurrence as a regular occurrence of the recurrence
                this.Close();
                using (var dbs = portal.CreateTransactionalDBScript())
                {
                    var deleteInfo = portal.CreateDeleteInfo(null);
                    deleteInfo.DeleteItem(this.UniqueId.Id, this.UniqueId.Boid);
                    portal.PerformDeleteInfo(deleteInfo, dbs);

                    var recurrenceBlockDatesService = new RecurrenceBlockDatesService(portal);
                    recurrenceBlockDatesService.DeleteAppointmentBlockDate(dbs, this.UniqueId.Id);

                    occurrence.occurrenceUpdateMode = OccurrenceUpdateMode.Occurrence;

                    occurrence.SaveToDBScript(dbs);
                    occurrence.CloseToDBScript(dbs);
                    dbs.Execute();
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(occurrence);
            }
        }

        [CallableAction(CallableActionMode.None | CallableActionMode.None | CallableActionMode.None)]
        public void SetRecurrenceEndDate()
        {
            // Only master occurrences can end their recurrence.
            if (!this.IsOccurrence)
            {
                throw new InvalidOperationException("Appointment does not belong to a recurrence");
            }

            if (this.IsAttendeeAppointment)
            {
                throw new InvalidOperationException("Attendee recurrence end date cannot be changed independently from master");
            }

            // The entered end date defaults to the pattern's end or to today plus the default
            // duration, and may not be earlier than the pattern start.
            var endDate = OblaTec.BW2Browser.Application.InputDate(
                this,
                "EndDate",
                this.currentRecurrence.EffectiveEndDate ?? DateTime.Today.AddDays(DefaultRecurrenceDurationInDays),
                this.currentRecurrence.StartDate);

            // The input returns DateTime.MinValue when the user cancels.
            if (endDate == DateTime.MinValue)
            {
                // user canceled
                return;
            }

            // Completes the recurrence at the chosen date in its own transaction, then closes this
            // item.
            using (var dbs = this.Portal.CreateTransactionalDBScript())
            {
                recurrenceService.Value.Complete(dbs, this.RecurrenceId, endDate);
                dbs.Execute();
            }
            this.Close();
        }

        private void ProcessInvitation(CalendarInvitationParticipantStatus partStatus, string customText)
        {
            // Applies the reply and saves and closes the item; OnSaveInternal queues the status
            // event during that save.
            this.UpdateInvitationStatus(partStatus, customText);
            this.SaveAndClose();
        }

        public IReadOnlyList<AppointmentAttendee> LoadAllAttendees()
        {
            return LoadAllAttendees(this.Portal, this.ID);
        }

        public static IReadOnlyList<AppointmentAttendee> LoadAllAttendees(Portal portal, long appointmentId)
        {
            // An unsaved appointment has no attendees to load.
            if (appointmentId == 0)
            {
                return Array.Empty<AppointmentAttendee>();
            }

            // The CTE resolves the master id, or the appointment's own id when it has no master.
            // The first part returns the master's external participant relations with their
            // related items. The second part returns the master and its attendee appointments with
            // their assignees, so the organizer row comes back with its id equal to Master_ID.
            var attendeesSql = $@"WITH tActivity AS (
SELECT COALESCE(Activity_Master_Activity_ID, Activity_ID) AS Master_ID
FROM terpActivities
WHERE Activity_ID = {appointmentId}
)
SELECT ItemRelation_ID, ItemRelation_BOID, Item_ID, Item_BOID, Master_ID, CalendarActivity_InvitationStatus_Dimension_ID, CalendarActivity_InvitationEmail
FROM terpItemsRelations
LEFT JOIN tbw2Items ON Item_ID = ItemRelation_Second_Item_ID
JOIN tActivity ON 1 = 1
JOIN twofCalendarActivities ON CalendarActivity_ID = ItemRelation_ID
WHERE ItemRelation_First_Item_ID = tActivity.Master_ID
AND ItemRelation_BOID = {Nortavex.Business.Constants.Activities.Objects.AppointmentExternalParticipant.Id}

UNION 

SELECT Activity_ID,  Activity_BOID, Activity_AssignedTo_Personnel_ID, Personnel_BOID, Master_ID, CalendarActivity_InvitationStatus_Dimension_ID, CalendarActivity_InvitationEmail
FROM terpActivities
JOIN terpPersonnels ON Personnel_ID = Activity_AssignedTo_Personnel_ID
JOIN tActivity ON 1 = 1
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE (Activity_Master_Activity_ID = tActivity.Master_ID OR Activity_ID = tActivity.Master_ID)
AND Activity_BOID = {Nortavex.Business.Constants.Activities.Objects.Appointment.Id}";
            var table = portal.GetTableNoCacheUpdate(attendeesSql);
            // Translates the related item ids into their medium captions.
            table.FullTranslate(portal, "Item_ID", "Item_BOID", "Caption", "Medium");

            return table.GetTableRows().Select(r => new AppointmentAttendee(
                    new ItemUniqueId(r.AsInt64("ItemRelation_ID"), r.AsInt64("ItemRelation_BOID")),
                    new ItemUniqueId(r.AsInt64("Master_ID"), Nortavex.Business.Constants.Activities.Objects.Appointment.Id),
                    new ItemUniqueId(r.AsInt64("Item_ID"), r.AsInt64("Item_BOID")),
                    r.AsString("CalendarActivity_InvitationEmail"),
                    r.AsInt64("CalendarActivity_InvitationStatus_Dimension_ID")))
                .ToList();
        }

        public void AddAttendee(AppointmentAttendee attendee)
        {
            // Attendees can be changed only on the master, and the attendee must belong to this
            // appointment. The changed flag is set so the save picks up the edit.
            if (this.IsAttendeeAppointment)
            {
                throw new LocalizableException("AppointmentAttendee.AttendeeChangeRestriction",
                    "Meeting participants can be changed only in the meeting chair's appointment");
            }

            if (attendee.MasterUniqueId != UniqueId)
            {
                throw new ArgumentException("Attendee has a wrong master appointment");
            }

            this.attendees.CurrentAttendees.Add(attendee);
            this.Properties[AttendeesChangedPropertyName].Value = true;
        }

        /// <summary>
        /// Used only for preview so that the optional attendees appear there too
        /// </summary>
        /// <param name="attendee"></param>
        public void AddAttendeeReadOnly(AppointmentAttendee attendee)
        {
            // Neither checks the master nor sets the changed flag.
            this.attendees.CurrentAttendees.Add(attendee);
        }

        public void RemoveAttendee(AppointmentAttendee attendee)
        {
            if (this.IsAttendeeAppointment)
            {
                throw new LocalizableException("AppointmentAttendee.AttendeeChangeRestriction",
                    "Meeting participants can be changed only in the meeting chair's appointment");
            }

            if (attendee.MasterUniqueId != UniqueId)
            {
                throw new ArgumentException("Attendee has a wrong master appointment");
            }

            this.attendees.CurrentAttendees.Remove(attendee);
            this.Properties[AttendeesChangedPropertyName].Value = true;
        }

        public AppointmentAttendee CreateAttendee(AppointmentAttendee attendee)
        {
            // Saves immediately and then reloads, to return the stored relation for the attendee's
            // related item; Single throws unless exactly one matches.
            AssertMasterId();
            this.AddAttendee(attendee);
            this.Save();
            var attendeeRelationUniqueId = this.LoadAllAttendees().Single(x => x.RelatedItemUniqueId == attendee.RelatedItemUniqueId);
            return attendeeRelationUniqueId;
        }

        public void DeleteAttendee(AppointmentAttendee attendee)
        {
            // Removes the attendee and saves immediately.
            AssertMasterId();
            this.RemoveAttendee(attendee);
            this.Save();
        }

        public IReadOnlyList<AppointmentResource> LoadResources()
        {
            return LoadResources(this.Portal, this.ID);
        }

        public static IReadOnlyList<AppointmentResource> LoadResources(Portal portal, long appointmentId)
        {
            // Returns the resource activities of the master appointment, found through the same
            // master-resolving CTE, leaving out those in the recycle bin.
            if (appointmentId == 0)
            {
                return Array.Empty<AppointmentResource>();
            }

            var resourcesSql = $@"WITH tActivity AS (
SELECT COALESCE(Activity_Master_Activity_ID, Activity_ID) AS Master_ID
FROM terpActivities
WHERE Activity_ID = {appointmentId}
)
SELECT Activity_ID, Master_ID, Activity_Resource_ID
FROM terpActivities
JOIN tActivity ON 1 = 1
WHERE (Activity_Master_Activity_ID = tActivity.Master_ID OR Activity_ID = tActivity.Master_ID)
AND Activity_BOID = {Nortavex.Business.Constants.Activities.Objects.AppointmentResource.Id}
AND Activity_RecycleBin = 0";

            return portal.GetTableNoCacheUpdate(resourcesSql).GetTableRows().Select(r => new AppointmentResource(
                    new ItemUniqueId(r.AsInt64("Activity_ID"), Nortavex.Business.Constants.Activities.Objects.AppointmentResource.Id),
                    new ItemUniqueId(r.AsInt64("Master_ID"), Nortavex.Business.Constants.Activities.Objects.Appointment.Id),
                    new ItemUniqueId(r.AsInt64("Activity_Resource_ID"), Nortavex.Business.Constants.Activities.Objects.Resource.Id)))
                .ToList();
        }

        public void AddResource(AppointmentResource resource)
        {
            // Unlike attendees, resources can be added or removed without checks; only the changed
            // flag is set.
            this.resources.CurrentResources.Add(resource);
            this.Properties[ResourcesChangedPropertyName].Value = true;
        }

        public void RemoveResource(AppointmentResource resource)
        {
            this.resources.CurrentResources.Remove(resource);
            this.Properties[ResourcesChangedPropertyName].Value = true;
        }

        protected virtual Recurrence.Recurrence GetDefaultRecurrence(PatternType patternType)
        {
            // Each default pattern repeats every period (interval 1) with the current times.
            // Weekly uses the start's weekday, monthly the start's day and yearly its day and
            // month. For example, a start on the 14th of a month gives a monthly pattern on day
            // 14. Any other type throws.
            if (patternType == PatternType.Daily)
            {
                return new DailyRecurrence(this.StartDate.Date, 1, this.StartDate.TimeOfDay, this.EndDate.TimeOfDay);
            }
            if (patternType == PatternType.Weekly)
            {
                return new WeeklyRecurrence(
                    this.StartDate.Date,
                    1,
                    this.StartDate.TimeOfDay,
                    this.EndDate.TimeOfDay,
                    new DayOfWeekCollection
                    {
                        this.StartDate.DayOfWeek
                    });
            }
            if (patternType == PatternType.Monthly)
            {
                return new MonthlyRecurrence(this.StartDate.Date, 1, this.StartDate.TimeOfDay, this.EndDate.TimeOfDay,
                    this.StartDate.Day);
            }
            if (patternType == PatternType.Yearly)
            {
                return new YearlyRecurrence(
                    this.StartDate.Date,
                    1,
                    this.StartDate.TimeOfDay,
                    this.EndDate.TimeOfDay,
                    this.StartDate.Day,
                    this.StartDate.Month);
            }
            throw new NotImplementedException();
        }

        protected long GetMasterRecurrenceId()
        {
            // Returns 0 without a query when there is no recurrence.
            if (this.RecurrenceId == 0) return 0L;
            var sql = $@"SELECT Recurrence_Master_Recurrence_ID
FROM terpRecurrences
WHERE Recurrence_ID = {this.RecurrenceId}";
            return Convert.ToInt64(Portal.GetSQLValue(sql));
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            // Google Calendar appointments cannot be changed locally except for a few properties.
            if (!this.Portal.User.IsAPIUser && this.ActivitySource == ActivitySource.Google)
            {
                foreach (var property in this.Properties.GetProperties().Where(c => !editablePropertiesForGoogleAppointments.Contains(c.Name)))
                {
                    property.ReadOnly = true;
                }

                this.SetAttendeeInputControllersAsReadonly();
                return;
            }

            // Attendee appointments lock the tags, the pattern type, the assignee and the
            // inherited properties. Those with a change exception are locked only when a master id
            // is set.
            if (this.IsAttendeeAppointment)
            {
                this.SetAttendeeInputControllersAsReadonly();

                if (this.Properties.Exists(PatternTypePropertyName))
                {
                    this.Properties[PatternTypePropertyName].ReadOnly = true;
                }

                var isAttendeeAppointment = this.GetMasterItemID() != 0;
                foreach (var inheritedProperty in AttendeeAppointmentInheritedMasterProperties)
                {
                    if (isAttendeeAppointment || !inheritedProperty.HasChangeException)
                    {
                        this.Properties[inheritedProperty.Name].ReadOnly = true;
                    }
                }

                this.Properties["Activity_AssignedTo_Personnel_ID"].ReadOnly = true;
            }

            this.SetPrePostProcessingReadOnly();
        }

        private void SetAttendeeInputControllersAsReadonly()
        {
            if (this.appointmentAttendeeInputController != null)
            {
                this.appointmentAttendeeInputController.tagInputControl.ReadOnly = true;
            }

            if (this.appointmentResourceInputController != null)
            {
                this.appointmentResourceInputController.tagInputControl.ReadOnly = true;
            }
        }

        private void SetPrePostProcessingReadOnly()
        {
            foreach (var property in PrePostProcessingProperties)
            {
                // All-day locks the processing types. A missing type locks its minutes, with 0
                // passed for them.
                this.Properties[property.PrePostProcessingDimension].SetReadOnlyAndResetValue(this.IsAllDay);
                this.Properties[property.PrePostProcessingMinutes].SetReadOnlyAndResetValue(this.Properties[property.PrePostProcessingDimension].IsEmpty, 0L);
            }
        }

        private void AssertMasterId()
        {
            // A saved master must not carry a master id other than its own.
            if (this.ID != 0
                && this.GetMasterItemID() != 0
                && this.GetMasterItemID() != this.ID)
            {
                // master appointment should be saved through attendee appointment
                throw new InvalidOperationException($"An appointment is not an attendee appointment but has id {this.ID} different from master appointment {this.GetMasterItemID()}");
            }
        }

        bool IEmailTagInputControllerBusinessItem.OnTagAdding(
            string controlName,
            ItemUniqueId uniqueId,
            string email)
        {
            // The organizer cannot be added as an attendee; returning false rejects the tag.
            if (uniqueId == this.AssigneeUniqueId)
            {
                this.ShowInformation("AppointmentAttendee.OrganizerCannotBeAddedAsAttendee");
                return false;
            }
            return true;
        }

        void IEmailTagInputControllerBusinessItem.OnTagAdded(
            string controlName,
            ItemUniqueId uniqueId,
            string email)
        {
            // Adding an account or contact tag fills the appointment's account or contact only
            // when it is empty.
            if (uniqueId.Boid == Nortavex.Business.Constants.Accounts.Objects.Account.Id)
            {
                if (this.Properties["Activity_Account_ID"].IsEmpty)
                {
                    // set title account only if the value is empty
                    this.Properties["Activity_Account_ID"].Value = uniqueId.Id;
                }
            }
            else if (uniqueId.Boid == Nortavex.Business.Constants.Accounts.Objects.Contact.Id)
            {
                if (this.Properties["Activity_AccountContact_ID"].IsEmpty)
                {
                    // set title contact only if the value is empty
                    this.Properties["Activity_AccountContact_ID"].Value = uniqueId.Id;
                }
            }
        }

        void IEmailTagInputControllerBusinessItem.OnTagCollectionModified(
            string controlName,
            string emailsAsString)
        {
            // Any change to the tags refreshes the available times.
            this.UpdateAvailableTimes();
        }

        private void UpdateAvailableTimes()
        {
            var availableTimesContainer = Host?.get_Container("ContainerAvailableTimes");
            if (availableTimesContainer == null)
            {
                return;
            }

            // The list is hidden for attendee appointments, for appointments without attendees and
            // for starts in the past.
            if (this.IsAttendeeAppointment || !this.attendees.CurrentAttendees.Any() || this.StartDate < DateTime.Now)
            {
                availableTimesContainer.Visible = false;
            }
            else
            {
                availableTimesContainer.Visible = true;
                this.LoadAvailableTimes();
            }
        }

        private void AssertOccurrenceBetweenPreviousAndNextOccurrences()
        {
            // Among the other appointments of the same recurrence, the query takes the latest
            // start of those originally before this one, and the earliest start of those
            // originally after it. NULL comes back as DateTime.MinValue, meaning there is no
            // neighbour.
            var sql =
                $@"SELECT MAX(CASE WHEN CalendarActivity_DateOriginalStart < {BusinessProperty.GetTimeStamp(OriginalStartDate)} THEN Activity_DateStart ELSE NULL END) AS EarliestDate
, MIN(CASE WHEN CalendarActivity_DateOriginalStart > {BusinessProperty.GetTimeStamp(OriginalStartDate)} THEN Activity_DateStart ELSE NULL END) AS LatestDate
FROM terpActivities
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE Activity_Recurrence_ID = {RecurrenceId} AND Activity_ID <> {ID}";
            var result = this.Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r => new { EarliestDate = r.AsDateTime("EarliestDate"), LatestDate = r.AsDateTime("LatestDate") }).ToList().Single();
            // The new start must be strictly after the previous start and strictly before the next
            // one. For example, with neighbours on Monday 09:00 and Wednesday 09:00, moving
            // Tuesday's occurrence to Wednesday 09:00 fails. A missing neighbour is shown as the
            // original start.
            if (result.EarliestDate != DateTime.MinValue && result.EarliestDate >= StartDate || result.LatestDate != DateTime.MinValue && result.LatestDate <= StartDate)
            {
                var exception = new LocalizableMessage("Appointment.OccurrenceDateRestriction",
                    "Occurrence cannot start before the previous [{earliestDate:d}] or after the following occurrence [{latestDate:d}]");
                exception.SetDateTime("earliestDate", result.EarliestDate != DateTime.MinValue ? result.EarliestDate : this.OriginalStartDate);
                exception.SetDateTime("latestDate", result.LatestDate != DateTime.MinValue ? result.LatestDate : this.OriginalStartDate);
                throw new LocalizableException(exception);
            }
        }

        protected override void OnDispose()
        {
            base.OnDispose();
            // Detaches the double-click handler attached in OnLayout.
            if (this.listAvailableTimes != null)
            {
                this.listAvailableTimes.RowDoubleClick -= this.OnAvailableTimesDoubleClick;
            }
        }

        /// <summary>
        /// Attendees of one appointment. A master gets an organizer entry built from itself;
        /// original attendees load lazily, with the organizer split out. Current attendees come
        /// from the tag input controller when it exists.
        /// </summary>
        private class AppointmentAttendeeCollection
        {
            private readonly Appointment appointment;
            private List<AppointmentAttendee> currentAttendees;
            private List<AppointmentAttendee> originalAttendees;
            private AppointmentAttendee organizer;

            public AppointmentAttendeeCollection(Appointment appointment)
            {
                this.appointment = appointment;
                this.organizer = !this.appointment.IsAttendeeAppointment
                    ? new AppointmentAttendee(
                        this.appointment.UniqueId,
                        this.appointment.UniqueId,
                        this.appointment.AssigneeUniqueId,
                        this.appointment.Organizer.Email, 0)
                    : null;
            }

            public AppointmentAttendee Organizer => this.organizer;

            public List<AppointmentAttendee> CurrentAttendees
            {
                get
                {
                    // With a controller, every read replaces the list, so additions to a returned
                    // list last only until the next read.
                    if (this.appointment.appointmentAttendeeInputController != null)
                    {
                        this.currentAttendees = new List<AppointmentAttendee>(this.appointment.appointmentAttendeeInputController.GetAttendees());
                    }
                    else if (this.currentAttendees == null)
                    {
                        // appointment item is not layouted - not changed
                        this.currentAttendees = new List<AppointmentAttendee>(this.OriginalAttendees);
                    }

                    return this.currentAttendees;
                }
            }

            public IReadOnlyList<AppointmentAttendee> OriginalAttendees
            {
                get
                {
                    // Loads once. It replaces the organizer with the row whose id equals the
                    // master id, which may be none, and keeps every other row as an attendee.
                    if (this.originalAttendees == null)
                    {
                        var attendees = this.appointment.LoadAllAttendees();
                        if (!attendees.Any())
                        {
                            this.originalAttendees = new List<AppointmentAttendee>();
                        }
                        else
                        {
                            this.organizer = attendees.Where(x => x.UniqueId.Id == this.appointment.GetMasterItemID()).SingleOrDefault();
                            this.originalAttendees = attendees.Where(x => !x.Equals(this.organizer)).ToList();
                        }
                    }
                    return this.originalAttendees;
                }
            }

            public IReadOnlyList<long> AllEmployeeIds
            {
                get
                {
                    // Distinct employee ids of the current attendees plus the organizer's id.
                    var employeeIds = this.CurrentAttendees.Where(x => x.RelatedItemUniqueId.Boid == Nortavex.Business.Constants.Organization.Objects.Employee.Id).Select(x => x.RelatedItemUniqueId.Id).ToHashSet(); // Do not allow to add more that one attendee appointment per employee
                    employeeIds.Add(this.Organizer.RelatedItemUniqueId.Id);
                    return employeeIds.ToList();
                }
            }

            public bool HasChanged
            {
                get
                {
                    // Unchanged when neither list was ever read. Otherwise the order of the lists
                    // counts as well as their content.
                    if (this.currentAttendees == null && this.originalAttendees == null)
                    {
                        return false; // attendee editor is not opened
                    }

                    return !this.CurrentAttendees.SequenceEqual(this.OriginalAttendees);
                }

            }
        }

        /// <summary>
        /// Immutable snapshot of a recurrence pattern, its property values keyed by appointment
        /// property name, and optional attendee and resource lists.
        /// </summary>
        private class AppointmentRecurrenceInfo
        {
            public AppointmentRecurrenceInfo(Recurrence.Recurrence pattern, Dictionary<string, object> propertyValues, IReadOnlyList<AppointmentAttendee> attendees, IReadOnlyList<AppointmentResource> resources)
            {
                this.Pattern = pattern;
                this.PropertyValues = propertyValues;
                this.Attendees = attendees;
                this.Resources = resources;
            }

            public Recurrence.Recurrence Pattern { get; }

            public IReadOnlyDictionary<string, object> PropertyValues { get; }

            public IReadOnlyList<AppointmentAttendee> Attendees { get; }

            public IReadOnlyList<AppointmentResource> Resources { get; }

            /// <summary>
            /// Selects the recurrence row through the appointment's recurrence id, under the table
            /// name CreateFromResultSet expects.
            /// </summary>
            public static void AddSelectByAppointmentId(DBScript dbs, long appointmentId)
            {
                dbs.AddSelect(
                    $"{appointmentId}_Recurrence",
                    $@"SELECT {string.Join(",", recurrencePropertyNames)}
FROM terpRecurrences
JOIN terpActivities ON Recurrence_ID = Activity_Recurrence_ID
 AND Activity_ID = {appointmentId}");
            }

            public static AppointmentRecurrenceInfo CreateFromResultSet(Portal portal, ResultSet rs, long id)
            {
                // Uses the first row only. It keeps only property values whose column was
                // selected, keyed by appointment property name, and returns null when there is no
                // row.
                var recurrenceTable = rs.GetTable($"{id}_Recurrence");
                if (recurrenceTable?.RowCount > 0)
                {
                    var pattern = RecurrenceFactory
                        .CreateRecurrence(recurrenceTable, 0, portal);
                    var properties = RecurrenceService.AppointmentCreateProperties
                        .Where(x => recurrenceTable.Columns[x.Item1])
                        .ToDictionary(x => x.Item2, x => recurrenceTable.GetValue(0, x.Item1));
                    return new AppointmentRecurrenceInfo(pattern, properties, null, null);
                }

                return null;
            }

            public static AppointmentRecurrenceInfo LoadByRecurrenceId(Portal portal, long recurrenceId)
            {
                // Recurrence id 0 is refused. Otherwise the row is loaded in its own script and
                // parsed like an opened item.
                if (recurrenceId == 0)
                {
                    throw new ArgumentException(nameof(recurrenceId));
                }

                using (var dbs = portal.CreateDBScript())
                {
                    dbs.AddSelect(
                        $"{recurrenceId}_Recurrence",
                        $@"SELECT {string.Join(",", recurrencePropertyNames)}
FROM terpRecurrences
WHERE Recurrence_ID = {recurrenceId}");
                    var rs = dbs.Execute();
                    return CreateFromResultSet(portal, rs, recurrenceId);
                }
            }

            /// <summary>
            /// Pattern columns followed by the recurrence fields used to fill a new occurrence; the
            /// same list serves both selects.
            /// </summary>
            private static readonly string[] recurrencePropertyNames = new[]
                                                                       {
                                                                           "Recurrence_ID",
                                                                           "Recurrence_BOID",
                                                                           "Recurrence_DateStart",
                                                                           "Recurrence_TimeStart",
                                                                           "Recurrence_DateEnd",
                                                                           "Recurrence_TimeEnd",
                                                                           "Recurrence_NoEndDate",
                                                                           "Recurrence_Pattern_Dimension_ID",
                                                                           "Recurrence_Interval",
                                                                           "Recurrence_WeekDayPattern",
                                                                           "Recurrence_Day",
                                                                           "Recurrence_Month_Dimension_ID",
                                                                           "Recurrence_Day_Dimension_ID",
                                                                           "Recurrence_WeekDay_Dimension_ID",
                                                                           "Recurrence_EndAfter",

                                                                           // recurrence properties to populate new occurrence item
                                                                           "Recurrence_Personnel_ID",
                                                                           "Recurrence_Priority_Dimension_ID",
                                                                           "Recurrence_Flag_Dimension_ID",
                                                                           "Recurrence_Account_ID",
                                                                           "Recurrence_AccountContact_ID",
                                                                           "Recurrence_PersonnelContact_ID",
                                                                           "Recurrence_Project_ID",
                                                                           "Recurrence_ProjectTask_ID",
                                                                           "Recurrence_ShowTimeAs_Dimension_ID",
                                                                           "Recurrence_Private_Dimension_ID",
                                                                           "Recurrence_Subject",
                                                                           "Recurrence_Location",
                                                                           "Recurrence_Keywords",
                                                                           "Recurrence_MeetingType_Dimension_ID",
                                                                           "Recurrence_Remarks",
                                                                           "Recurrence_AssignedFrom_Personnel_ID",
                                                                           "Recurrence_AssignedTo_Team_ID",
                                                                           "Recurrence_CalendarUID",
                                                                           "Recurrence_IsAllDay"
                                                                       };
        }

        /// <summary>
        /// Resources of one appointment, read from the resource tag controller after layout and
        /// from the database before.
        /// </summary>
        private class AppointmentResourceCollection
        {
            private readonly Appointment appointment;
            private List<AppointmentResource> currentResources;
            private List<AppointmentResource> originalResources;

            public AppointmentResourceCollection(Appointment appointment)
            {
                this.appointment = appointment;
            }

            public List<AppointmentResource> CurrentResources
            {
                get
                {
                    // With a controller, every read replaces the list; otherwise the loaded
                    // resources are copied once.
                    if (this.appointment.appointmentResourceInputController != null)
                    {
                        this.currentResources = new List<AppointmentResource>(this.appointment.appointmentResourceInputController.GetResources());
                    }
                    else if (this.currentResources == null)
                    {
                        // appointment item is not layouted - not changed
                        this.currentResources = new List<AppointmentResource>(this.OriginalResources);
                    }

                    return this.currentResources;
                }
            }

            public IReadOnlyList<AppointmentResource> OriginalResources
            {
                get
                {
                    if (this.originalResources == null)
                    {
                        // Loads once, into a fresh list that callers cannot affect.
                        var resources = this.appointment.LoadResources();
                        if (!resources.Any())
                        {
                            this.originalResources = new List<AppointmentResource>();
                        }
                        else
                        {
                            this.originalResources = resources.ToList();
                        }
                    }

                    return this.originalResources;
                }
            }

            public bool HasChanged
            {
                get
                {
                    // Unchanged when neither list was read; otherwise the stored lists are
                    // compared in order.
                    if (this.currentResources == null && this.originalResources == null)
                    {
                        return false; // attendee editor is not opened
                    }

                    return !this.currentResources.SequenceEqual(this.originalResources);
                }
            }
        }
    }
}
