/*
 * Chooses the business item email service for an item. Among the registered services that report
 * themselves applicable, the one with the lowest Order wins. The overload also sets that service's
 * create mode.
 */
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.ItemEmails
{
    public static class BusinessItemEmailServiceSelector
    {
        public static IBusinessItemEmailService TryGetService(ItemUniqueId uniqueId)
        {
            var services = ContainerFactory.GetItem<System.Collections.Generic.IEnumerable<IBusinessItemEmailService>>(null);
            // OrderBy is stable, so on equal Order the earlier service in the enumerated sequence
            // wins. No match returns null.
            return services.Where(x => x.IsApplicable(uniqueId)).OrderBy(x => x.Order).FirstOrDefault();
        }

        public static IBusinessItemEmailService TryGetService(ItemUniqueId uniqueId, BusinessItemEmailCreateMode createMode)
        {
            var service = TryGetService(uniqueId);
            // A null result is passed back as it is, with no create mode set.
            if (service != null)
                service.CreateMode = createMode;
            return service;
        }
    }
}
