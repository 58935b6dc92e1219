/*
 * Holds fixed tables that map mobile application codes, both versioned strings and short codes, to
 * security role IDs and license module numbers. It also groups the module numbers into three
 * families. Lookups throw ArgumentException for unknown codes or module numbers.
 * SplitApplicationCodes turns a semicolon-separated list into individual codes, dropping the bare
 * entries "ios" and "and". LicenseMobileModuleService passes those codes to GetModuleNumber and
 * reads the families.
 */
namespace Nortavex.Business.Licensing
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using Nortavex.Business.License;

    public class MobileClientVersionService : IMobileClientVersionService
    {
        public const string ClientVersionErp = "ios-erp";

        public const string ClientVersionCrm = "ios-crm";

        public const string ClientVersionSm = "ios-sm";

        public const string ClientVersionWarehouse = "app-wh";

        public const string ClientVersionExpenses = "app-exp";

        public const string ClientVersionXamarinCrmiOS = "ios-uni";

        public const string ClientVersionXamarinCrmAndroid = "and-uni";

        public const string ClientVersionXamarinSmiOS = "ios-uni-sm";

        public const string ClientVersionXamarinSmAndroid = "and-uni-sm";

        public const string ClientCodeCrm = "crm";

        public const string ClientCodeSm = "sm";

        public const string ClientCodeWarehouse = "wh";

        public const string ClientCodeExpenses = "exp";

        /// <summary>
        /// These five module numbers appear in both the family list and the code table;
        /// GetMobileModuleNumbers returns exactly these five.
        /// </summary>
        public const int ModuleCrm = 29;

        public const int ModuleSm = 30;

        public const int ModuleErp = 31;

        public const int ModuleWarehouse = 34;

        public const int ModuleExpenses = 36;

        /// <summary>
        /// Each module number belongs to one family here; order inside a family matters because
        /// LicenseMobileModuleService reverses it to pick one module per user.
        /// </summary>
        private static readonly MobileClientFamilies clientFamilies = new MobileClientFamilies(new[]
        {
            new MobileClientFamily(
                "Mobile Client",
                new[]
                    {
                        ModuleCrm,
                        ModuleSm,
                        ModuleErp
                    }),
            new MobileClientFamily(
                "Warehouse",
                new[]
                    {
                        ModuleWarehouse
                    }),
            new MobileClientFamily(
                "Expenses",
                new[]
                    {
                        ModuleExpenses
                    })
        });

        /// <summary>
        /// Built on first access; it has the same thirteen keys as the module table, and versioned
        /// and short codes for the same product share one role.
        /// </summary>
        private static readonly Lazy<Dictionary<string, long>> ApplicationCodeUserRoleIds = new Lazy<Dictionary<string, long>>(
            () => new Dictionary<string, long>
                      {
                          { ClientVersionErp, Constants.Security.Roles.MobileDevicesErp.Id },
                          { ClientVersionCrm, Constants.Security.Roles.MobileDevicesCrm.Id },
                          { ClientVersionXamarinCrmiOS, Constants.Security.Roles.MobileDevicesCrm.Id },
                          { ClientVersionXamarinCrmAndroid, Constants.Security.Roles.MobileDevicesCrm.Id },
                          { ClientVersionXamarinSmiOS, Constants.Security.Roles.MobileDevicesSm.Id },
                          { ClientVersionXamarinSmAndroid, Constants.Security.Roles.MobileDevicesSm.Id },
                          { ClientVersionSm, Constants.Security.Roles.MobileDevicesSm.Id },
                          { ClientVersionWarehouse, Constants.Security.Roles.MobileDevicesWarehouse.Id },
                          { ClientVersionExpenses, Constants.Security.Roles.MobileDevicesExpenses.Id },
                          { ClientCodeCrm, Constants.Security.Roles.MobileDevicesCrm.Id },
                          { ClientCodeSm, Constants.Security.Roles.MobileDevicesSm.Id },
                          { ClientCodeWarehouse, Constants.Security.Roles.MobileDevicesWarehouse.Id },
                          { ClientCodeExpenses, Constants.Security.Roles.MobileDevicesExpenses.Id }
                          
                      });

        /// <summary>
        /// Keys use the default case-sensitive comparer, e.g. "and-uni-sm" maps to 30 and "crm"
        /// maps to 29.
        /// </summary>
        private static readonly Lazy<Dictionary<string, int>> ApplicationLicenseModuleIds = new Lazy<Dictionary<string, int>>(
            () => new Dictionary<string, int>
                      {
                          { ClientVersionErp, ModuleErp },
                          { ClientVersionCrm, ModuleCrm },
                          { ClientVersionXamarinCrmiOS, ModuleCrm },
                          { ClientVersionXamarinCrmAndroid, ModuleCrm },
                          { ClientVersionXamarinSmiOS, ModuleSm },
                          { ClientVersionXamarinSmAndroid, ModuleSm },
                          { ClientVersionSm, ModuleSm },
                          { ClientVersionWarehouse, ModuleWarehouse },
                          { ClientVersionExpenses, ModuleExpenses },
                          { ClientCodeCrm, ModuleCrm },
                          { ClientCodeSm, ModuleSm },
                          { ClientCodeWarehouse, ModuleWarehouse },
                          { ClientCodeExpenses, ModuleExpenses }
                          
                      });

        public MobileClientFamily GetFamily(int moduleNumber)
        {
            // Throws ArgumentException when no family contains the number.
            return clientFamilies.GetFamily(moduleNumber);
        }

        public long GetRoleId(string applicationCode)
        {
            // Exact, case-sensitive match; "CRM" is not mapped.
            if (!ApplicationCodeUserRoleIds.Value.ContainsKey(applicationCode))
            {
                throw new ArgumentException("Application code [" + applicationCode + "] is not mapped to a user role");
            }

            return ApplicationCodeUserRoleIds.Value[applicationCode];
        }

        public int GetModuleNumber(string applicationCode)
        {
            if (!ApplicationLicenseModuleIds.Value.ContainsKey(applicationCode))
            {
                throw new ArgumentException("Application code [" + applicationCode + "] is not mapped to a license module");
            }

            return ApplicationLicenseModuleIds.Value[applicationCode];
        }

        /// <summary>
        /// "ios;ios-crm;;crm" yields "ios-crm" and "crm"; only exact "ios" or "and" entries are
        /// dropped, and a string of only separators yields an empty array rather than throwing.
        /// </summary>
        public string[] SplitApplicationCodes(string codes)
        {
            if (string.IsNullOrEmpty(codes))
            {
                throw new ArgumentException("codes");
            }

            return codes.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(
                    code => code != "ios"
                        && code != "and").ToArray();
        }

        public IEnumerable<MobileClientFamily> GetFamilies()
        {
            return clientFamilies.Families;
        }

        public IEnumerable<int> GetMobileModuleNumbers()
        {
            // Builds a new list on each call, with duplicates removed because several codes share
            // a module.
            return ApplicationLicenseModuleIds.Value.Select(x => x.Value).Distinct().ToList();
        }

        /// <summary>
        /// Class that is responsible for grouping applications into families
        /// </summary>
        private class MobileClientFamilies
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="MobileClientFamilies"/> class.
            /// </summary>
            /// <param name="families">
            /// The families.
            /// </param>
            public MobileClientFamilies(IEnumerable<MobileClientFamily> families)
            {
                // Stores the sequence as given; no copy is taken.
                this.Families = families;
            }

            /// <summary>
            /// Gets the families.
            /// </summary>
            public IEnumerable<MobileClientFamily> Families { get; private set; }

            public MobileClientFamily GetFamily(int moduleNumber)
            {
                // Returns the first family containing the number, or throws if none does.
                var family = this.Families.Where(x => x.ContainsModuleNumber(moduleNumber)).FirstOrDefault();
                if (family == null)
                {
                    throw new ArgumentException(string.Format("Unknown mobile module number [{0}]", moduleNumber));
                }

                return family;
            }
        }
    }
}
