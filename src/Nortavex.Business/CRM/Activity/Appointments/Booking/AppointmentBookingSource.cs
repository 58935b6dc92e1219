/*
 * Lazily loads the booking row linked to one appointment and keeps it for the life of this object.
 * The first read of AppointmentBooking calls Load. Load queries terpAppointmentBookings by the
 * appointment's activity id and maps at most one row into an AppointmentBooking. The result is
 * stored even when it is null, and the loaded flag stops any later query.
 */
using System.Linq;
using OblaTec.BW2Browser;
using static Nortavex.Business.Constants.VNextIntegration;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public class AppointmentBookingSource
    {
        private readonly long appointmentId;
        private readonly Portal portal;
        private AppointmentBooking value;
        /// <summary>
        /// Set after the first load so that a null result is cached too; testing value for null
        /// instead would run the query again on every read.
        /// </summary>
        private bool loaded;

        public AppointmentBookingSource(Appointment appointment) : this(appointment.Portal, appointment.ID)
        {

        }
        public AppointmentBookingSource(Portal portal, long appointmentId)
        {
            this.appointmentId = appointmentId;
            this.portal = portal;
        }

        public AppointmentBooking AppointmentBooking
        {
            get
            {
                if (!loaded)
                {
                    value = Load();
                    loaded = true;
                }
                return value;
            }
        }

        private AppointmentBooking Load()
        {
            // A zero id skips the query and yields null, which the property then caches.
            if (appointmentId == default(long))
                return null;

            // Without a configured server base address, no booking is read and null is returned.
            if (string.IsNullOrEmpty(Registry.ServerBaseAddress.Value))
                return null;

            string sql = $@"SELECT AppointmentBooking_AppointmentBookingType_ID, AppointmentBooking_Personnel_ID
, AppointmentBooking_BookingDate, AppointmentBooking_DateStart, AppointmentBooking_DateEnd
, AppointmentBooking_Company, AppointmentBooking_Salutation, AppointmentBooking_FirstName, AppointmentBooking_LastName
, AppointmentBooking_Email, AppointmentBooking_Phone, AppointmentBooking_Subject, AppointmentBooking_Remarks
FROM terpAppointmentBookings
WHERE AppointmentBooking_Activity_ID = {appointmentId}";
            // SingleOrDefault gives null when no booking row matches and throws
            // InvalidOperationException when more than one does. A duplicate booking for one
            // activity therefore surfaces as an exception on the first access to
            // AppointmentBooking.
            return portal.GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(r => new AppointmentBooking
                {
                    AppointmentBookingTypeId = r.AsInt64("AppointmentBooking_AppointmentBookingType_ID"),
                    EmployeeId = r.AsInt64("AppointmentBooking_Personnel_ID"),

                    BookingDate = r.AsDateTime("AppointmentBooking_BookingDate"),
                    DateStart = r.AsDateTime("AppointmentBooking_DateStart"),
                    DateEnd = r.AsDateTime("AppointmentBooking_DateEnd"),

                    Company = r.AsString("AppointmentBooking_Company"),
                    Salutation = r.AsString("AppointmentBooking_Salutation"),
                    FirstName = r.AsString("AppointmentBooking_FirstName"),
                    LastName = r.AsString("AppointmentBooking_LastName"),

                    Email = r.AsString("AppointmentBooking_Email"),
                    Phone = r.AsString("AppointmentBooking_Phone"),

                    Subject = r.AsString("AppointmentBooking_Subject"),
                    Remarks = r.AsString("AppointmentBooking_Remarks"),
                })
                .SingleOrDefault();
        }
    }
}
