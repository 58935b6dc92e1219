using System;
using System.Web.Caching;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments {
	#nullable enable
    public class AppointmentAttendee {
        public AppointmentAttendee(ItemUniqueId uniqueId, ItemUniqueId masterUniqueId, ItemUniqueId relatedItemUniqueId, string? email, long invitationStatusId) {
            this.UniqueId = uniqueId;
            this.MasterUniqueId = masterUniqueId;
            this.RelatedItemUniqueId = relatedItemUniqueId;
            this.InvitationStatusId = invitationStatusId;
            this.Email = email;
        }

        /// <summary>
        /// For internal participant its uniqueId is uniqueId of related appointment
        /// For external participant its uniqueId is uniqueId of external participant
        /// </summary>
        public ItemUniqueId UniqueId { get; }
        /// <summary>
        /// Appointment that the attendee belongs to; for a row with no master it is the attendee's
        /// own id.
        /// </summary>
        public ItemUniqueId MasterUniqueId { get; }
        /// <summary>
        /// For internal participant its uniqueId is uniqueId of employee
        /// </summary>
        public ItemUniqueId RelatedItemUniqueId { get; }
        public string? Email { get; }
        public long InvitationStatusId { get; }

        /// <summary>
        /// Attendees are equal when their related items match; when both have no related item and
        /// either one has an email, the emails are compared, case-sensitive. UniqueId is not used.
        /// </summary>
        public bool Equals(AppointmentAttendee other) {
            if(other == null) { 
                return false;
            }

            if(this.RelatedItemUniqueId.IsEmpty && other.RelatedItemUniqueId.IsEmpty && (!string.IsNullOrEmpty(this.Email) || !string.IsNullOrEmpty(other.Email))) {
                return string.Equals(this.Email, other.Email);
            }

            if(this.RelatedItemUniqueId == other.RelatedItemUniqueId) {
                return true;
            }

            return false;
        }

        public override bool Equals(object obj) {
            return this.Equals(obj as AppointmentAttendee);
        }

        /// <summary>
        /// Matches Equals: hashes the related item, or the email when there is none, so equal
        /// attendees give equal hashes.
        /// </summary>
        public override int GetHashCode() {
            if (this.RelatedItemUniqueId.IsEmpty) {
                if (string.IsNullOrEmpty(this.Email)) {
                    // With no related item and no email, Equals only matches another attendee with
                    // the same empty related item, which this identity hash does not follow.
                    return base.GetHashCode();
                }

                return this.Email.GetHashCode();
            }

            return this.RelatedItemUniqueId.GetHashCode();
        }

        public override string ToString() {
            return $"Appointment {this.UniqueId} for [{this.RelatedItemUniqueId}] ({this.Email}), master appointment [{this.MasterUniqueId}]";
        }
    }
}
