using Nortavex.Business.Constants;
using MailBee.Mime;
namespace Nortavex.Connector.Portal.EmailBuilders
{
    /// <summary>
    /// Helpers for building mail activities.
    /// </summary>
    public static class EmailBuilderHelper
    {
        public static long GetActivityPrivateDimensionId(MailSensitivity sensitivity, bool assignedToTeam, long emailAccountPrivateDimensionId)
        {
            // Any sensitivity other than None or Normal makes the mail private; team assignment
            // overrides both.
            var dimensionId = sensitivity == MailSensitivity.None || sensitivity == MailSensitivity.Normal
                ? emailAccountPrivateDimensionId
                : Common.Dimensions.SecurityPrivate.Id;

            if (assignedToTeam)
            {
                dimensionId = Common.Dimensions.SecurityTeam.Id;
            }

            return dimensionId;
        }
    }
}
