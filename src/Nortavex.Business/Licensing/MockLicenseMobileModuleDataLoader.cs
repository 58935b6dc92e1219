/*
 * Keeps mobile licensing data in memory, filled by callers through the Add methods; GetMaxCals and
 * LoadMobileApplicationRegistrations return the very collections held, not copies.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.License;

namespace Nortavex.Business.Licensing
{
    public class MockLicenseMobileModuleDataLoader : ILicenseMobileModuleDataLoader
    {
        private readonly Dictionary<int, int> maxCals;
        private readonly List<MobileApplicationRegistration> registrations;

        public MockLicenseMobileModuleDataLoader()
        {
            maxCals = new Dictionary<int, int>();
            registrations = new List<MobileApplicationRegistration>();
        }

        public void AddMaxCals(int moduleNumber, int calsNumber)
        {
            // Each module number may be set once; a second call for the same module throws rather
            // than overwriting the limit.
            if (maxCals.ContainsKey(moduleNumber))
            {
                throw new ArgumentException("moduleNumber");
            }
            maxCals.Add(moduleNumber, calsNumber);
        }

        public void AddMobileModuleRegistration(long userId, string applicationCode)
        {
            registrations.Add(new MobileApplicationRegistration() { UserId = userId, ApplicationCode = applicationCode });
        }

        public Dictionary<int, int> GetMaxCals()
        {
            return maxCals;
        }

        /// <summary>
        /// Returns the live list, so later additions show up in results fetched earlier.
        /// </summary>
        public IEnumerable<MobileApplicationRegistration> LoadMobileApplicationRegistrations()
        {
            return registrations;
        }
    }
}
