/*
 * Reads mobile licensing data for the licence check: the per-module CAL limits come from the
 * shared ClientLicenseChecker instance, and a portal SQL query shows which user has registered
 * which mobile application type.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.License;
using static Nortavex.Business.Constants.MobileClient.Objects;

namespace Nortavex.Business.Licensing
{
    public class LicenseMobileModuleDataLoader : ILicenseMobileModuleDataLoader
    {
        private Portal portal;

        public LicenseMobileModuleDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        public Dictionary<int, int> GetMaxCals()
        {
            return ClientLicenseChecker.Instance.GetMaxModuleCals();
        }

        public IEnumerable<MobileApplicationRegistration> LoadMobileApplicationRegistrations()
        {
            var SQL = $@"SELECT UserMobileDevice_User_ID, UserMobileDevice_DeviceType
FROM terpUsersMobileDevices
WHERE UserMobileDevice_BOID = {DeviceRegistration.Id}";
            var table = portal.GetTable(SQL);
            // The Select is deferred, so rows become registrations only when the caller enumerates
            // the result, and again on every enumeration.
            return table.GetTableRows().Select(r => new MobileApplicationRegistration()
            {
                UserId = Convert.ToInt64(r["UserMobileDevice_User_ID"]),
                ApplicationCode = Convert.ToString(r["UserMobileDevice_DeviceType"])
            });
        }
    }
}
