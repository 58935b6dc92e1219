using System;
using Nortavex.Business.CRM.Activity;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    /// <summary>
    /// Maps meeting invitation replies between the enum, calendar dimensions and the participation
    /// strings used in invitations.
    /// </summary>
    public static class CalendarInvitationEnumerationExtensions
    {
        public static string ToGuid(this CalendarInvitationParticipantStatus status)
        {
            switch (status)
            {
                case CalendarInvitationParticipantStatus.Accepted:
                    return Constants.Activities.Dimensions.AppointmentInvitationStatusAccepted.Guid;
                case CalendarInvitationParticipantStatus.Tentative:
                    return Constants.Activities.Dimensions.AppointmentInvitationStatusTentative.Guid;
                case CalendarInvitationParticipantStatus.Declined:
                    return Constants.Activities.Dimensions.AppointmentInvitationStatusDeclined.Guid;
                default:
                    // Every status that is not handled here, NeedsAction included, maps to
                    // pending.
                    return Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Guid;
            }
        }

        public static string ToStatusString(this CalendarInvitationParticipantStatus status)
        {
            switch (status)
            {
                case CalendarInvitationParticipantStatus.Accepted:
                    return "ACCEPTED";
                case CalendarInvitationParticipantStatus.Tentative:
                    return "TENTATIVE";
                case CalendarInvitationParticipantStatus.Declined:
                    return "DECLINED";
                default:
                    return "NEEDS-ACTION";
            }
        }

        public static long ToShowAsDimensionId(this CalendarInvitationParticipantStatus status, long currentDimensionId)
        {
            switch (status)
            {
                case CalendarInvitationParticipantStatus.Accepted:
                    // Accepting promotes a tentative display to busy but keeps any other choice
                    // the user made, such as free.
                    if (Constants.Activities.Dimensions.AppointmentShowAsTentative.Id == currentDimensionId)
                    {
                        return Constants.Activities.Dimensions.AppointmentShowAsBusy.Id;
                    }
                    return currentDimensionId;
                case CalendarInvitationParticipantStatus.Tentative:
                    return Constants.Activities.Dimensions.AppointmentShowAsTentative.Id;
                case CalendarInvitationParticipantStatus.Declined:
                    return Constants.Activities.Dimensions.AppointmentShowAsNone.Id;
                default:
                    // NeedsAction has no show-as mapping and throws. Callers must handle pending
                    // replies before calling this.
                    throw new NotImplementedException($"Unknown status {status}");
            }
        }

        public static CalendarInvitationParticipantStatus ParseParticipantStatus(string status)
        {
            // The match is exact and case-sensitive. Any other text, lower case included, is read
            // as NeedsAction.
            switch (status)
            {
                case "ACCEPTED":
                    return CalendarInvitationParticipantStatus.Accepted;
                case "TENTATIVE":
                    return CalendarInvitationParticipantStatus.Tentative;
                case "DECLINED":
                    return CalendarInvitationParticipantStatus.Declined;
                default:
                    return CalendarInvitationParticipantStatus.NeedsAction;
            }
        }

        /// <summary>
        /// Ids that match no known dimension, 0 included, are read as NeedsAction.
        /// </summary>
        public static CalendarInvitationParticipantStatus ParseParticipantStatus(this long statusId)
        {
            if (statusId == Constants.Activities.Dimensions.AppointmentInvitationStatusAccepted.Id)
                return CalendarInvitationParticipantStatus.Accepted;
            if (statusId == Constants.Activities.Dimensions.AppointmentInvitationStatusTentative.Id)
                return CalendarInvitationParticipantStatus.Tentative;
            if (statusId == Constants.Activities.Dimensions.AppointmentInvitationStatusDeclined.Id)
                return CalendarInvitationParticipantStatus.Declined;
            return CalendarInvitationParticipantStatus.NeedsAction;
        }

        public static string ToRoleString(this CalendarInvitationParticipantRole role)
        {
            switch (role)
            {
                case CalendarInvitationParticipantRole.RequiredParticipant:
                    return "REQ-PARTICIPANT";
                case CalendarInvitationParticipantRole.OptionalParticipant:
                    return "OPT-PARTICIPANT";
                case CalendarInvitationParticipantRole.NonParticipant:
                    return "NON-PARTICIPANT";
                default:
                    // Every role that is not listed, organizer included, maps to CHAIR.
                    return "CHAIR";
            }
        }

        public static string ToMethodString(this CalendarInvitationMethod method)
        {
            switch (method)
            {
                case CalendarInvitationMethod.Request:
                    return "REQUEST";
                case CalendarInvitationMethod.Reply:
                    return "REPLY";
                default:
                    // Every method that is not Request or Reply is written as CANCEL.
                    return "CANCEL";
            }
        }
    }
}
