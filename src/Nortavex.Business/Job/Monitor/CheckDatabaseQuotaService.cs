using OblaTec.BW2Browser;
using System;
using System.Diagnostics;
using System.Globalization;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckDatabaseQuotaService : IPortalHealthMonitoringService
    {
        private readonly Portal portal;
        private readonly TraceSource trace = new TraceSource("Portal.Service");

        public CheckDatabaseQuotaService(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            // A quota of 0 or less, which is the registry default, turns the check off.
            int dbQuota = Convert.ToInt32(portal.GetUserRegistryEntryValue(Constants.Common.Registry.DBQuote.Guid, 0));
            if (dbQuota > 0)
            {
                string[] sqls =
                {
                    $@"
SELECT DBLength_Length
FROM twofDBLengths
WHERE DBLength_Item_ID IS NULL AND DBLength_Key = 4 AND DBLength_Length / 1000 > {dbQuota}",
                    $@"Exec sp_spaceused"
                };

                //Executing both statements within same SQL batch to save on database roundtrips.
                var tables = portal.GetTablesNoCacheUpdate(sqls);

                double dbCalcSize = 0;
                // The stored length is checked first. sp_spaceused is consulted only when the
                // stored length is within the quota.
                if (0 < tables[0].RowCount)
                {
                    dbCalcSize = tables[0].GetValueAsInt32(0, "DBLength_Length") / 1000d;
                    trace.TraceEvent(TraceEventType.Warning, 1003, $"Calculated db size exceeds portal quota. Quota {dbQuota}, value: {dbCalcSize}");
                    return false;
                }
                string dbSize = tables[1].GetValueAsString(0, "database_size");
                // Converts KB to the quota unit with a factor of 1000, e.g. "2500.50 MB" gives
                // 2500500 KB, then 2500.5.
                dbCalcSize = ConvertSpaceUsedToKb(dbSize) / 1000d;

                if (dbCalcSize > dbQuota)
                {
                    trace.TraceEvent(TraceEventType.Warning, 1003, $"Calculated db size exceeds portal quota. Quota {dbQuota}, value: {dbCalcSize}");
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// sp_spaceused returns the space used in a formated string.
        /// This method converts the string to double, and computes it as kilo bytes.
        /// </summary>
        /// <param name="str">string in format "[regExp:\d+([.,]\d+)?] (MB|KB|B)"</param>
        /// <returns>Space used converted to kilo bytes</returns>
        double ConvertSpaceUsedToKb(string str)
        {
            var descriptionParts = str.Split(' ');
            // Expects exactly one space between number and unit. Any other layout throws, which
            // the caller does not catch.
            if (2 != descriptionParts.Length)
            {
                throw new Exception($"sp_spaceused returned a string that cannot be split into a [value unit] pair: {str}");
            }

            // Parses with the invariant culture, so the decimal separator does not depend on the
            // server's culture.
            if (!double.TryParse(descriptionParts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out var spaceUsed))
            {
                throw new Exception($"Failed to parse the output of the sp_spaceused to a double: {str}");
            }

            switch (descriptionParts[1])
            {
                case "MB":
                    // The cases fall through to KB so that every unit ends up in kilobytes, using
                    // 1000 rather than 1024.
                    spaceUsed *= 1000;
                    goto case "KB";
                case "B":
                    spaceUsed /= 1000;
                    goto case "KB";
                case "KB":
                    break;
                default:
                    throw new Exception($"sp_spaceused returned a string with an unexpected unit: {str}");
            }

            return spaceUsed;
        }
    }
}
