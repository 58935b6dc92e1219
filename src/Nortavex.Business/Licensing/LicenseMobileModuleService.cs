/*
 * Counts how many users hold mobile cals per module and compares these counts with the maximums
 * from the data loader. LoadUsedModuleNumbersPerUser expands each registration's application codes
 * into distinct user and code pairs, then maps them to module numbers. GetMobileUserCals keeps at
 * most one module per family for each user and counts users per module. GetCalAvailability
 * combines those counts with the family's maximums for one requested module, counting the
 * requesting user exactly once.
 */
namespace Nortavex.Business.Licensing
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;

    using Nortavex.Business.License;

    public class LicenseMobileModuleService : ILicenseMobileModuleService
    {
        private static readonly TraceSource ts = new TraceSource("Business.Licensing");

        /// <summary>
        /// Supplies both the maximum cals per module and the mobile application registrations.
        /// </summary>
        private readonly ILicenseMobileModuleDataLoader dataLoader;

        public LicenseMobileModuleService(ILicenseMobileModuleDataLoader dataLoader)
        {
            this.dataLoader = dataLoader;
        }

        public Dictionary<int, int> GetMaxCals()
        {
            return this.dataLoader.GetMaxCals();
        }

        public Dictionary<int, int> GetUsedCals()
        {
            return this.GetMobileUserCals();
        }

        /// <summary>
        /// Leaves out the given user so GetCalAvailability can add that user back once for the
        /// requested module.
        /// </summary>
        public Dictionary<int, int> GetUsedCalsByOtherUser(long userIdtoExclude)
        {
            return this.GetMobileUserCals(userIdtoExclude);
        }

        private Dictionary<int, int> GetMobileUserCals(long? userIdtoExclude = null)
        {
            // Resolved from ContainerFactory on every call rather than held as a field.
            var mobileClientVersionService = ContainerFactory.GetItem<IMobileClientVersionService>();

            var families = mobileClientVersionService.GetFamilies();

            var modulesPerUser = new Dictionary<long, List<int>>();
            foreach (var userToModules in this.LoadUsedModuleNumbersPerUser(userIdtoExclude))
            {
                var modules = new List<int>();

                foreach (var family in families)
                {
                    // Walks the family's modules from last to first and keeps the first one the
                    // user has, so each user counts once per family; if AllModuleNumbers is 29,
                    // 30, 31, a user with 29 and 31 counts only toward 31.
                    foreach (var module in family.AllModuleNumbers.Reverse())
                    {
                        if (userToModules.Contains(module))
                        {
                            modules.Add(module);

                            break;
                        }
                    }
                }

                modulesPerUser.Add(userToModules.Key, modules);
            }

            var mobileModuleToCalsUsed = new Dictionary<int, int>();

            // Every known module number gets an entry, zero when no user holds it.
            foreach (var moduleNumber in mobileClientVersionService.GetMobileModuleNumbers())
            {
                var cals = modulesPerUser.Count(x => x.Value.Contains(moduleNumber));
                mobileModuleToCalsUsed.Add(moduleNumber, cals);
            }

            return mobileModuleToCalsUsed;
        }

        private ILookup<long, int> LoadUsedModuleNumbersPerUser(long? userIdtoExclude)
        {
            var mobileClientVersionService = ContainerFactory.GetItem<IMobileClientVersionService>();

            // Distinct compares the anonymous pairs by value, so a code registered twice for one
            // user yields one pair; an empty application code makes SplitApplicationCodes throw
            // and aborts the whole count.
            var codesPerUser = this.dataLoader.LoadMobileApplicationRegistrations()
                .SelectMany(r => mobileClientVersionService.SplitApplicationCodes(r.ApplicationCode).Select(code => new {r.UserId, Code = code}))
                .Distinct()
                .ToList();
            // Exclusion is applied after de-duplication and drops all of that user's pairs.
            if (userIdtoExclude != null)
            {
                codesPerUser = codesPerUser.Where(codePerUser => codePerUser.UserId != userIdtoExclude.Value).ToList();
            }

            return codesPerUser.ToLookup(
                codePerUser => codePerUser.UserId,
                codePerUser =>
                    {
                        // GetModuleNumber throws for unmapped codes; a user's "ios-crm" and "crm"
                        // both map to 29, so the lookup may repeat a number, which the later
                        // Contains checks tolerate.
                        return mobileClientVersionService.GetModuleNumber(codePerUser.Code);
                    });
        }

        public CalAvailability GetCalAvailability(long userId, int moduleNumber)
        {
            var mobileClientVersionService = ContainerFactory.GetItem<IMobileClientVersionService>();

            var family = mobileClientVersionService.GetFamily(moduleNumber);
            var familyModuleNumbers = family.AllModuleNumbers;

            var usedCalsByOtherUser = this.GetUsedCalsByOtherUser(userId);
            var maxCals = this.GetMaxCals();

            int licenseSum = 0;
            bool licenseEnabled = false;
            bool moduleNumberUsed = false;

            // In family order, licenseSum carries used minus max forward, clamped at zero each
            // step; licenseEnabled becomes true only if the requested module or a later one has a
            // maximum above zero. For example, requesting 31 with no maximum and no other users
            // gives sum 1, not enabled, so the result is ModuleNotLicensed.
            foreach (var familyModuleNumber in familyModuleNumbers)
            {
                int usedCals = usedCalsByOtherUser.ContainsKey(familyModuleNumber) ? usedCalsByOtherUser[familyModuleNumber] : 0;
                int maxCal = maxCals.ContainsKey(familyModuleNumber) ? maxCals[familyModuleNumber] : 0;

                // Take into account the current user
                if (familyModuleNumber == moduleNumber)
                {
                    usedCals++;
                    moduleNumberUsed = true;
                }

                licenseEnabled = moduleNumberUsed && (licenseEnabled || maxCal > 0);
                licenseSum = Math.Max(0, licenseSum - maxCal + usedCals);
            }

            // A zero sum returns AllLicensesInUse before licensing is checked.
            if (licenseSum == 0)
            {
                return CalAvailability.AllLicensesInUse;
            }

            if (!licenseEnabled)
            {
                return CalAvailability.ModuleNotLicensed;
            }

            // Calculate the number os cals for license installed of the family
            var installedQuantity = maxCals.Where(x => familyModuleNumbers.Contains(x.Key)).Sum(x => x.Value);
            // These family totals are unclamped sums over all modules in the family, using the
            // counts that exclude the requesting user.
            var usedQuantity = usedCalsByOtherUser.Where(x => familyModuleNumbers.Contains(x.Key)).Sum(x => x.Value);
            if(installedQuantity <= usedQuantity)
            {
                return CalAvailability.AllModuleLicensesInUse;
            }

            return CalAvailability.Available;
        }
    }
}
