/*
 * Computes the earliest start date for a license contract change and maps contract-type text to
 * LicenseContractType. A downgrade must start on the 1st of a quarter-start month (January, April,
 * July or October) at least one month away; any other change may start tomorrow.
 */
using OblaTec.BW2Browser;
using Newtonsoft.Json;
using System;
using System.Web.UI.WebControls;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.License;

namespace Nortavex.Business.Licensing
{
    public class LicenseContractHelper
    {
        public DateTime GetEarliestDateAvailable(bool isDowngrade)
        {
            if (isDowngrade)
            {
                DateTime downgradeDate = DateTime.Today.AddMonths(1);
                if (downgradeDate.Day == 1)
                {
                    if (downgradeDate.Month == 1 || downgradeDate.Month == 4
                        || downgradeDate.Month == 7 || downgradeDate.Month == 10)
                    {
                        return downgradeDate;
                    }
                }
                // Snaps to the 1st and moves one month on, then the loop walks to the next
                // quarter-start month; from the 15th of month 2 this gives the 1st of month 4.
                downgradeDate = downgradeDate.AddDays(1 - downgradeDate.Day).AddMonths(1);
                while (!(downgradeDate.Month == 1 || downgradeDate.Month == 4
                        || downgradeDate.Month == 7 || downgradeDate.Month == 10))
                {
                    downgradeDate = downgradeDate.AddMonths(1);
                }
                return downgradeDate;
            }
            return DateTime.Today.AddDays(1);
        }

        public LicenseContractType ParseLicenseContractType(string contractType)
        {
            // Matching ignores case under the invariant culture, so "On Site" and "SAAS" are
            // accepted; null or any other text throws.
            if ("on site".Equals(contractType, StringComparison.InvariantCultureIgnoreCase))
            {
                return LicenseContractType.OnSite;
            }
            if ("saas".Equals(contractType, StringComparison.InvariantCultureIgnoreCase))
            {
                return LicenseContractType.SaaS;
            }
            throw new ArgumentException("[" + contractType + "] is not valid value for LicenseContractType");
        }
    }
}
