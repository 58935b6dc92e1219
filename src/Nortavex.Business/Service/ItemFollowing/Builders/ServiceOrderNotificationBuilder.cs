/*
 * Service orders use the case subject and the case status field. Case_Remarks is added as a second
 * watched field after the inherited status.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using System.Collections.Generic;

    internal class ServiceOrderNotificationBuilder : CaseNotificationBuilder
    {
        public ServiceOrderNotificationBuilder(Portal portal)
            : base(portal)
        {
        }

        public override IEnumerable<string> GetNotifyOnChangePropertyNames()
        {
            foreach (var propertyName in base.GetNotifyOnChangePropertyNames())
            {
                yield return propertyName;
            }

            yield return "Case_Remarks";
        }
    }
}
