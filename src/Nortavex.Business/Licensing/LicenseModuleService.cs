/*
 * Reports, for each module in the client license checker's maximum CAL list, its local module ID,
 * the allowed number of calls and the calls in use. Module rows and lease counts are loaded in one
 * batch of two named queries. Mobile CAL usage comes from the mobile module service.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Licensing
{
    public class LicenseModuleData
    {
        public long ModuleId { get; private set; }
        public int ModuleNumber { get; private set; }
        public int MaxCalls { get; private set; }
        public int CallsInUse { get; private set; }

        public LicenseModuleData(long moduleId, int moduleNumber, int maxCalls, int callsInUse)
        {
            this.ModuleId = moduleId;
            this.ModuleNumber = moduleNumber;
            this.MaxCalls = maxCalls;
            this.CallsInUse = callsInUse;
        }
    }

    public class LicenseModuleService
    {
        private readonly Portal portal;

        public LicenseModuleService(Portal portal)
        {
            this.portal = portal;
        }

        public async Task<IEnumerable<LicenseModuleData>> LoadModuleData()
        {
            var result = new List<LicenseModuleData>();

            var queries = new Dictionary<string, string>
            {
                ["Modules"] = $@"SELECT LicenseModule_ID, LicenseModule_Number 
FROM terpLicenseModules  
WHERE LicenseModule_BOID = {Constants.Security.Objects.LicenseModule.Id}",
                ["Leases"] = @"SELECT LicenseLease_Module_Number, COUNT(*) AS SessionCount 
FROM tbw2LicensesLeases 
GROUP BY LicenseLease_Module_Number"
            };



            var mobileLicenseService = ContainerFactory.GetItem<License.ILicenseMobileModuleService>();
            var mobileModuleCals = mobileLicenseService.GetUsedCals();

            // Both named queries are loaded in one call and read back by their dictionary keys.
            var resultTables = await portal.GetTablesAsync(queries);

            foreach (var module in ClientLicenseChecker.Instance.GetMaxModuleCals())
            {
                // Stays 0 when no local module row has this number.
                long moduleId = 0;
                var sessions = 0;

                var index = resultTables["Modules"].GetRowIndex(module.Key, "LicenseModule_Number");
                if (index >= 0)
                {
                    moduleId = resultTables["Modules"].GetValueAsInt64(index, "LicenseModule_ID");
                }

                // Mobile usage takes precedence: when the mobile service reports the module, lease
                // rows are not counted. Example: module 7 with 3 mobile CALs and 5 lease rows
                // reports 3.
                if (mobileModuleCals.ContainsKey(module.Key))
                {
                    // there is active mobile module connection
                    sessions = mobileModuleCals[module.Key];
                }
                else
                {
                    index = resultTables["Leases"].GetRowIndex(module.Key, "LicenseLease_Module_Number");
                    if (index >= 0)
                    {
                        // SessionCount is the number of lease rows for the module; a module with
                        // no leases keeps 0.
                        sessions = resultTables["Leases"].GetValueAsInt32(index, "SessionCount");
                    }
                }
                
                // module.Value is the maximum number of calls from the license checker.
                result.Add(new LicenseModuleData(moduleId, module.Key, module.Value, sessions));
            }
            return result;
        }
    }
}
