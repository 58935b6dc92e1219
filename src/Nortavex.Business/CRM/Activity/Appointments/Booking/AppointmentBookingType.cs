/*
 * Business object for a booking type that keeps dependent fields editable only while their
 * controlling field is set. On create it fills the pre- and post-processing minute lists from an
 * ITimeIntervalValueProvider. Both a property change and a read-only refresh route to two helpers.
 * One locks the reminder minutes to 0 when a reminder is inactive, and the other locks the
 * processing minutes to 0 when no processing type is chosen.
 */
using System;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Common;
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public class AppointmentBookingType : BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            var timeIntervalValueProvider = ContainerFactory.GetItem<ITimeIntervalValueProvider>();
            DateTimeFunctions.AddMinutesToListItems(Properties["AppointmentBookingType_PreProcessingMinutes"], timeIntervalValueProvider.PreProcesingMinutes.ToArray());
            DateTimeFunctions.AddMinutesToListItems(Properties["AppointmentBookingType_PostProcessingMinutes"], timeIntervalValueProvider.PostProcesingMinutes.ToArray());
        }

        /// <summary>
        /// Pairs each processing-type property (Item1) with the minutes property it controls
        /// (Item2); SetPrePostProcessingReadOnly walks these pairs.
        /// </summary>
        private static readonly Tuple<string, string>[] PrePostProcessingProperties = new[]
        {
            new Tuple<string, string>("AppointmentBookingType_PreProcessingType_Dimension_ID", "AppointmentBookingType_PreProcessingMinutes"),
            new Tuple<string, string>("AppointmentBookingType_PostProcessingType_Dimension_ID", "AppointmentBookingType_PostProcessingMinutes"),
        };

        protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            // Only the four controlling properties trigger a re-evaluation; any other change gets
            // just the base handling.
            switch (sender.Name)
            {
                case "AppointmentBookingType_Personnel_ReminderActive":
                case "AppointmentBookingType_Customer_ReminderActive":
                    SetReminderMinutesBeforeStartReadOnly();
                    break;
                case "AppointmentBookingType_PreProcessingType_Dimension_ID":
                case "AppointmentBookingType_PostProcessingType_Dimension_ID":
                    SetPrePostProcessingReadOnly();
                    break;
            }
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            // Per-field locks are reapplied only when the object itself is editable; a read-only
            // object keeps the state that base.SetReadOnly gave it.
            if (!ReadOnly)
            {
                SetReminderMinutesBeforeStartReadOnly();
                SetPrePostProcessingReadOnly();
            }
        }

        private void SetReminderMinutesBeforeStartReadOnly()
        {
            // For example, unticking Personnel_ReminderActive passes true here, which locks its
            // minutes field with reset value 0.
            Properties["AppointmentBookingType_Personnel_ReminderMinutesBeforeStart"]
                .SetReadOnlyAndResetValue(!Properties["AppointmentBookingType_Personnel_ReminderActive"].ValueAsBoolean,
                0);
            Properties["AppointmentBookingType_Customer_ReminderMinutesBeforeStart"]
                .SetReadOnlyAndResetValue(!Properties["AppointmentBookingType_Customer_ReminderActive"].ValueAsBoolean,
                0);
        }

        private void SetPrePostProcessingReadOnly()
        {
            foreach (var properties in PrePostProcessingProperties)
            {
                // A processing type left empty locks its minutes field with reset value 0L, a
                // long, unlike the int 0 used for the reminder minutes.
                Properties[properties.Item2].SetReadOnlyAndResetValue(Properties[properties.Item1].IsEmpty,
                    0L);
            }
        }
    }
}
