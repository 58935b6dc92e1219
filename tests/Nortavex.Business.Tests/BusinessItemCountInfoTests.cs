/*
 * Builds the item counter for the team spam email navigation entry from a COUNT query and checks
 * that it reacts to a server event. In that event a spam email of team 5 turns from public to
 * private. The event data is a JSON dictionary with each field's new value and its Original_
 * value.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Nortavex.Business.Common;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Business.Tests
{
    public class BusinessItemCountInfoTests
    {
        [Fact]
        public void TeamMailboxCounterIsRecountedWhenAPublicEmailOfAnotherTeamTurnsPrivate()
        {
            // The portal is joined before the factory is built on it.
            var portal = Program.Join();
            // The SQL text and the team spam object id choose which counter the factory returns.
            var info = new BusinessItemCountInfoFactory(portal).GetByNavigationItem("SELECT COUNT(*) FROM terpActivities",
                Constants.Activities.Objects.TeamEmailSpam.Id, 0);
            // The event ActivityBase sends when the email of team 5 is saved as private.
            var e = new ItemEventArgs(new ServerEvent
            {
                ServerEvent_Item_ID = 900,
                ServerEvent_Item_BOID = Constants.Activities.Objects.SpamEmail.Id,
                ServerEvent_Data = JsonConvert.SerializeObject(new Dictionary<string, string>
                {
                    ["Activity_Private_Dimension_ID"] = Constants.Common.Dimensions.SecurityPrivate.Id.ToString(),
                    ["Original_Activity_Private_Dimension_ID"] = Constants.Common.Dimensions.SecurityPublic.Id.ToString(),
                    ["Activity_AssignedTo_Personnel_ID"] = "0",
                    ["Original_Activity_AssignedTo_Personnel_ID"] = "0",
                    ["Activity_AssignedTo_Team_ID"] = "5",
                    ["Original_Activity_AssignedTo_Team_ID"] = "5",
                    ["Activity_Status_Dimension_ID"] = Constants.Activities.Dimensions.EmailStatusInbox.Id.ToString(),
                    ["Original_Activity_Status_Dimension_ID"] = Constants.Activities.Dimensions.EmailStatusInbox.Id.ToString(),
                }),
            });

            // Only the privacy dimension differs between the new and original values. That change
            // alone must make the team counter handle the event, since the team's count can
            // change.
            Assert.True(info.DoesHandleItemEvent(e));
        }
    }
}
