/*
 * Loads max CAL counts as an int-to-int dictionary and the mobile application registrations.
 */
using System.Collections.Generic;

namespace Nortavex.Business.License
{
    public interface ILicenseMobileModuleDataLoader
    {
        Dictionary<int, int> GetMaxCals();
        IEnumerable<MobileApplicationRegistration> LoadMobileApplicationRegistrations();
    }
}
