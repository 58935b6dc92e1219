/*
 * Maximum and used CALs as int-to-int dictionaries, plus availability per user and module number.
 */
using System.Collections.Generic;

namespace Nortavex.Business.License
{
    public interface ILicenseMobileModuleService
    {
        Dictionary<int, int> GetMaxCals();
        Dictionary<int, int> GetUsedCals();
        CalAvailability GetCalAvailability(long userId, int moduleNumber);
    }
}
