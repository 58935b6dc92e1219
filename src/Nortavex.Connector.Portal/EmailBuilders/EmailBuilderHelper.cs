/*
 * Picks the private dimension id for an activity made from a mail: the account's own dimension for
 * ordinary sensitivity, a fixed private dimension for any other, and the team dimension whenever
 * the activity goes to a team.
 */
using MailBee.Mime;
namespace Nortavex.Connector.Portal.EmailBuilders
{
    public static class EmailBuilderHelper
    {
        public static long GetActivityPrivateDimensionId(MailSensitivity sensitivity, bool assignedToTeam, long emailAccountPrivateDimensionId)
        {
            var dimensionId = sensitivity == MailSensitivity.None || sensitivity == MailSensitivity.Normal
                ? emailAccountPrivateDimensionId
                : Business.Constants.Common.Dimensions.SecurityPrivate.Id;

            // Team assignment overrides sensitivity, so a mail marked Private but assigned to a
            // team still gets the team dimension.
            if (assignedToTeam)
            {
                dimensionId = Business.Constants.Common.Dimensions.SecurityTeam.Id;
            }

            return dimensionId;
        }
    }
}
