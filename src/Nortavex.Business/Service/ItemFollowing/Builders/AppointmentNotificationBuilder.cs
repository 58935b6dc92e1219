/*
 * Appointment notifications reuse the activity subject and watched fields. Activity_Location is
 * added as a fifth watched field after the four inherited ones.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using System.Collections.Generic;

    internal class AppointmentNotificationBuilder : ActivityNotificationBuilder
    {
        public AppointmentNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            foreach (var propertyName in base.GetNotifyOnChangePropertyNames())
            {
                yield return propertyName;
            }

            yield return "Activity_Location";
        }
    }
}
