/*
 * Supplies the dunning settings as a sequence, taking no arguments.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Dunning
{
    public interface IDunningSettingsService
    {
        IEnumerable<DunningSettings> GetDunningSettings();
    }
}
