/*
 * Loads a licence contract's header fields and item lines from the database through the portal and
 * builds a LicenseContract from them. It also sums item amounts across active contracts.
 * GetContractItemsAsync sends both of its queries in one GetTablesAsync call, then passes the
 * result tables to small protected virtual readers, each of which a subclass can override to
 * change a query or how a column is read. Header values are always read from row 0 of the contract
 * table.
 */
using System;
using System.Data;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.Business.License;
using Nortavex.BW2Client.Extensions;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseContractDataLoader : ILicenseContractDataLoader {
        private readonly Portal portal;

        public LicenseContractDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        public async Task<LicenseContract> GetContractItemsAsync(long licenseContractId) {
            // The keys "contract" and "items" are the names under which GetTablesAsync returns
            // each result table, so the lookups below must use the same strings.
            var queries = new Dictionary<string, string>
            {
                ["contract"] = GetContractSqlQuery(licenseContractId),
                ["items"] = GetContractItemsSqlQuery(licenseContractId)
            };
            
            var tablesFromCache = await portal.GetTablesAsync(queries);

            // Items come from the items table. The four header fields all read row 0 of the
            // contract table, which the query filters by the single contract ID.
            var contractItems = LoadContractItems(tablesFromCache["items"]);
            var contractType = GetLicenseContractType(tablesFromCache["contract"]);
            var supportType = GetLicenseContractSupportType(tablesFromCache["contract"]);
            var contractStartDate = GetLicenseContractStartDate(tablesFromCache["contract"]);
            var contractNumber = GetLicenseContractNumber(tablesFromCache["contract"]);
            
            var contract = new LicenseContract(contractType, supportType, contractStartDate, contractNumber, contractItems);
            
            return contract;
        }

        protected virtual string GetContractSqlQuery(long licenseContractId) {
            var str = $@"SELECT LicenseContract_Type, LicenseContract_SupportType, LicenseContract_DateFrom, LicenseContract_Number
 FROM terpLicenseContracts
WHERE LicenseContract_ID = {licenseContractId}";
            return str;
        }

        protected virtual string GetContractItemsSqlQuery(long licenseContractId) {
            var str = $@"SELECT LicenseContractItem_ID, LicenseContractItem_Quantity, LicenseContractItem_Price, LicenseContractItem_Amount,
LicenseContractItem_LicensePackage_ID, LicensePackage_NortavexID, LicensePackage_Code
 FROM terpLicenseContractsItems
 INNER JOIN terpLicensePackages ON LicensePackage_ID = LicenseContractItem_LicensePackage_ID
WHERE LicenseContractItem_LicenseContract_ID = {licenseContractId}";
            return str;
        }

        /// <summary>
        /// Reads the type as text from row 0 and leaves the parsing to LicenseContractHelper.
        /// </summary>
        protected virtual LicenseContractType GetLicenseContractType(Table tb) {
            var cellText = tb.GetValueAsString(0, "LicenseContract_Type");
            var licenseContractHelper = new LicenseContractHelper();
            return licenseContractHelper.ParseLicenseContractType(cellText);
        }

        protected virtual LicenseContractSupportType GetLicenseContractSupportType(Table tb) {
            // Convert.ToByte throws OverflowException for values outside 0–255. A value in range
            // is cast to the enum without checking that it names a defined member.
            return (LicenseContractSupportType)Convert.ToByte(tb.GetValue(0, "LicenseContract_SupportType"));
        }

        protected virtual DateTime GetLicenseContractStartDate(Table tb) {
            return tb.GetValueAsDateTime(0, "LicenseContract_DateFrom");
        }

        protected virtual int GetLicenseContractNumber(Table tb) {
            return tb.GetValueAsInt32(0, "LicenseContract_Number");
        }

        /// <summary>
        /// Builds one LicenseContractItem per row of the items query, keyed by LicensePackage_Code,
        /// with capacity preset to the row count. An empty table gives an empty dictionary, and
        /// Dictionary.Add throws ArgumentException if two lines of the contract share a package
        /// code.
        /// </summary>
        protected virtual Dictionary<string, LicenseContractItem> LoadContractItems(Table tb) {
            var mem = new Dictionary<string, LicenseContractItem>(tb.RowCount);

            for (var i = 0; i < tb.RowCount; ++i) {
                var packageId = tb.GetValueAsInt64(i, "LicenseContractItem_LicensePackage_ID");
                var packageNortavexId = tb.GetValueAsInt64(i, "LicensePackage_NortavexID");
                var packageCode = tb.GetValueAsString(i, "LicensePackage_Code");
                var contractLineId = tb.GetValueAsInt64(i, "LicenseContractItem_ID");
                var quantity = tb.GetValueAsInt32(i, "LicenseContractItem_Quantity");
                var price = tb.GetValueAsDecimal(i, "LicenseContractItem_Price");
                var amount = tb.GetValueAsDecimal(i, "LicenseContractItem_Amount");
                var contractItem = new LicenseContractItem(contractLineId, packageId, packageNortavexId, packageCode, quantity, price, amount);
                mem.Add(packageCode, contractItem);
            }
            return mem;
        }

        /// <summary>
        /// Sums LicenseContractItem_Amount over the items of every contract whose status dimension
        /// equals the active-status constant. SQL SUM returns one row even when nothing matches,
        /// with NULL in TotalAmount, so row 0 is always present.
        /// </summary>
        public virtual decimal LoadActiveLicenseContractPackagesTotalAmount() {
            string sqlQuery =
                $@"SELECT SUM(LicenseContractItem_Amount) As TotalAmount
 FROM terpLicenseContractsItems
INNER JOIN terpLicenseContracts ON LicenseContract_ID = LicenseContractItem_LicenseContract_ID
WHERE LicenseContract_Status_Dimension_ID = {Constants.Security.Dimensions.LicenseContractStatusActive.Id} ";
            var tableFromCache = portal.GetTableNoCacheUpdate(sqlQuery);
            var totalAmount = tableFromCache.GetValueAsDecimal(0, "TotalAmount");
            return totalAmount;
        }
    }
}
