/*
 * Carries one appointment booking as settable data: type, employee and creator ids, booking and
 * start/end times, and customer contact and text fields.
 */
using System;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public class AppointmentBooking
    {
        public AppointmentBooking()
        {

        }
        public long AppointmentBookingTypeId { get; set; }
        public long EmployeeId { get; set; }
        public long CreatedByUserId { get; set; }
        public DateTime BookingDate { get; set; }
        public DateTime DateStart { get; set; }
        public DateTime DateEnd { get; set; }

        public string Company { get; set; }
        public string Salutation { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        /// <summary>
        /// Computed on each read; null parts count as empty, so two null names give a single space.
        /// </summary>
        public string FullName { get { return FirstName + " " + LastName; } }
        public string Email { get; set; }
        public string Phone { get; set; }
        public string Subject { get; set; }
        public string Remarks { get; set; }

    }
}
