/*
 * Reads one license contract into LicenseContractData: the header (start date, currency, support
 * type) and its lines (quantity, price, amount, package NortavexID). It returns null when no
 * contract has the given ID.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.License;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Licensing
{
    public class LicenseRequestBuilder
    {
        private Portal portal;
        public LicenseRequestBuilder(Portal portal)
        {
            this.portal = portal;
        }
        public LicenseContractData LoadLicenseContract(long licenseContractId)
        {
            // Both queries are sent in one call; tables[0] holds the header and tables[1] the
            // lines sorted by package NortavexID.
            string[] queries = new string[]
            {
$@"SELECT LicenseContract_DateFrom, LicenseContract_Currency, LicenseContract_SupportType FROM terpLicenseContracts WHERE LicenseContract_ID = {licenseContractId}",
$@"SELECT LicenseContractItem_Quantity, LicenseContractItem_Price, LicenseContractItem_Amount, LicensePackage_NortavexID FROM terpLicenseContractsItems 
                LEFT JOIN terpLicensePackages ON LicensePackage_ID = LicenseContractItem_LicensePackage_ID
                WHERE LicenseContractItem_LicenseContract_ID = {licenseContractId}
                ORDER BY LicensePackage_NortavexID"
            };

            Table[] tables = portal.GetTablesNoCacheUpdate(queries);
            // A missing header row means there is no such contract, and the lines are then not
            // read at all.
            if(tables[0].RowCount == 0)
            {
                return null;
            }

            List<LicenseContractLineData> items = new List<LicenseContractLineData>();
            // With no line rows the item list stays empty rather than null.
            for (int i = 0; i < tables[1].RowCount; i++)
            {
                int quantity = tables[1].GetValueAsInt32(i, "LicenseContractItem_Quantity");
                decimal price = tables[1].GetValueAsDecimal(i, "LicenseContractItem_Price");
                decimal amount = tables[1].GetValueAsDecimal(i, "LicenseContractItem_Amount");

                // The left join leaves the package NortavexID empty for a line without a package;
                // how that reads as Int64 depends on the table accessor.
                var lineItem = new LicenseContractLineData(tables[1].GetValueAsInt64(i, "LicensePackage_NortavexID"), quantity, price, amount);
                items.Add(lineItem);
            }

            // Header values come from the first row only, since the ID condition selects a single
            // contract.
            DateTime dateFrom = tables[0].GetValueAsDateTime(0, "LicenseContract_DateFrom");
            string currency = tables[0].GetValueAsString(0, "LicenseContract_Currency");
            // The support type value is converted to a byte and cast to the enum. Values above 255
            // make Convert.ToByte throw OverflowException, and other numbers become enum values
            // even when no member carries that number.
            LicenseContractSupportType supportType = (LicenseContractSupportType)Convert.ToByte(tables[0].GetValue("LicenseContract_SupportType"));

            // Items keep the query's order by package NortavexID.
            return new LicenseContractData(dateFrom, currency, items, supportType);
        }
    }
}
