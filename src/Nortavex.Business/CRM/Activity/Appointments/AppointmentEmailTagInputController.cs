/*
 * Maps between appointment attendees and the tags of an email tag input that accepts employees,
 * accounts, contacts, free email addresses and distribution lists. SetAttendees writes each
 * attendee as a tag and stores its attendee id, master id and invitation status as custom data on
 * the tag. GetAttendees reads them back, so identities survive a round trip through the control.
 */
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business.Common;
using Nortavex.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using static Nortavex.Business.Constants;

namespace Nortavex.Business.CRM.Activity.Appointments
{
public class AppointmentEmailTagInputController : EmailTagInputController
{
    private const string TagCustomDataTagUniqueId = "TagDataItemUniqueId";
    private const string TagCustomDataTagMasterUniqueId = "TagDataItemMasterUniqueId";
    private const string TagCustomDataTagItemInvitationStatusId = "TagDataItemInvitationStatusId";

    public AppointmentEmailTagInputController(ActivityBase activity, string controlName) :
        base(activity, controlName, EmailTagInputSupportedItemTypes.Employee | EmailTagInputSupportedItemTypes.Account |
                                    EmailTagInputSupportedItemTypes.Contact | EmailTagInputSupportedItemTypes.AnyEmail |
                                    EmailTagInputSupportedItemTypes.EmailDistributionList)
    {
    }

    public IReadOnlyList<AppointmentAttendee> GetAttendees()
    {
        return tagInputControl.Tags.Select(x => ToAppointmentAttendee(x)).ToList();
    }

    /// <summary>
    /// Change notifications are suspended while the tags are rebuilt. Modified is then reset, so
    /// loading attendees does not count as a user edit. The finally block resumes notifications
    /// even if building a tag fails.
    /// </summary>
    public void SetAttendees(IEnumerable<AppointmentAttendee> attendees)
    {
        try
        {
            tagInputControl.SuspendModify();
            tagInputControl.Tags.Clear();
            foreach (var attendee in attendees)
            {
                var tagInput = CreateTagInput(new EmailTagInputData
                    { ItemUniqueId = attendee.RelatedItemUniqueId, Email = attendee.Email });
                tagInput.set_CustomData(TagCustomDataTagUniqueId, attendee.UniqueId);
                tagInput.set_CustomData(TagCustomDataTagMasterUniqueId, attendee.MasterUniqueId);
                tagInput.set_CustomData(TagCustomDataTagItemInvitationStatusId, attendee.InvitationStatusId);
                tagInputControl.AddTag(tagInput);
            }

            tagInputControl.Modified = false;
        }
        finally
        {
            tagInputControl.ResumeModify();
        }
    }

    /// <summary>
    /// A tag the user added has no stored data. Its master id then falls back to the owning
    /// activity's id and its status to pending. The email is read from the TagCustomDataEmail key.
    /// </summary>
    private AppointmentAttendee ToAppointmentAttendee(OblaTec.BW2Browser.Controls.TagInput tagInput)
    {
        var masterUniqueId = GetUniqueIdFromCustomData(tagInput, TagCustomDataTagMasterUniqueId);
        if (masterUniqueId.IsEmpty) masterUniqueId = owner.UniqueId;
        var invitationStatusId =
            tagInput.get_CustomData(TagCustomDataTagItemInvitationStatusId) == null
                ? Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id
                : (long)tagInput.get_CustomData(TagCustomDataTagItemInvitationStatusId);
        return new AppointmentAttendee(GetUniqueIdFromCustomData(tagInput, TagCustomDataTagUniqueId), masterUniqueId,
            tagInput.ItemUniqueId,
            tagInput.get_CustomString(TagCustomDataEmail), invitationStatusId);
    }
}
}
