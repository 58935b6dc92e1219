/*
 * Provides data operations for replacing a license contract: reading the package quantities of an
 * existing contract, and deleting a contract with its items. After a deletion, it removes packages
 * that are not of the newest version. Queries go through the portal's table loader, and deletions
 * are batched into one DB script per step.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Licensing.LicenseContractRepresentation;
using Nortavex.Controls.SpreadSheet;

namespace Nortavex.Business.Licensing
{
    public class LicenseContractUtils
    {
        private readonly Portal portal;

        private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

        public LicenseContractUtils(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Loads License package quantities from the existing contract.
        /// </summary>
        public async Task<Dictionary<long, decimal>> LoadExistingContractQuantities(Portal portal, long activeContractId)
        {
            var query = $@"SELECT LicensePackage_NortavexId, LicenseContractItem_Quantity 
    FROM terpLicenseContractsItems 
    LEFT JOIN terpLicensePackages ON LicenseContractItem_LicensePackage_ID = LicensePackage_ID
    WHERE LicenseContractItem_LicenseContract_ID = {activeContractId}";

            // Keyed by the package's LicensePackage_NortavexId, not by the contract item ID; the
            // value is the quantity on that item.
            var quantityCorrections = new Dictionary<long, decimal>();

            // Runs against the portal passed as argument, not the one held by this instance.
            var licenseContractItemPackages = await portal.GetTableAsync(query); 

            // Add throws if two items of the contract point to the same package NortavexId. An
            // empty result gives an empty dictionary.
            for (var i = 0; i < licenseContractItemPackages.RowCount; i++)
            {
                var packageNortavexId = licenseContractItemPackages.GetValueAsInt64(i, "LicensePackage_NortavexId");
                quantityCorrections.Add(packageNortavexId, licenseContractItemPackages.GetValueAsDecimal(i, "LicenseContractItem_Quantity"));
            }

            return quantityCorrections;
        }

        /// <summary>
        /// Deletes all contract items, contract itself and outdated packages
        /// </summary>
        public async Task DeleteContract(long activeContractId)
        {
            // Only item IDs are needed, because the script deletes by item ID and business object
            // ID.
            var query = $@"SELECT LicenseContractItem_ID FROM terpLicenseContractsItems
WHERE LicenseContractItem_LicenseContract_ID = {activeContractId} ";

            var packageItems = await portal.GetTableAsync(query); 

            using (var script = portal.CreateDBScript())
            {
                for (var i = 0; i < packageItems.RowCount; i++)
                {
                    var licenseContractItemId = packageItems.GetValueAsInt64(i, "LicenseContractItem_ID");
                    // Each item delete is queued before the contract delete, so the items come
                    // first in the script.
                    script.AddDeleteItemUnchecked(licenseContractItemId, Constants.Security.Objects.LicenseContractItem.Id);
                }

                script.AddDeleteItemUnchecked(activeContractId, Constants.Security.Objects.LicenseContract.Id);
                script.Execute();
            }

            // Package cleanup is a separate step after the contract script has executed and is not
            // part of that script.
            await DeleteAllOutdatedPackages();
        }


        /// <summary>
        /// Deletes all packages that are not of the latest version.
        /// </summary>
        private async Task DeleteAllOutdatedPackages()
        {
            // Selects every package of the package business object whose version differs from the
            // highest stored version; e.g. with versions 3, 4 and 5 stored, the rows of versions 3
            // and 4 are returned.
            var query = $@"SELECT LicensePackage_ID FROM terpLicensePackages
WHERE LicensePackage_BOID = {Constants.Security.Objects.LicensePackage.Id}
AND LicensePackage_Version<>
(SELECT MAX(LicensePackage_Version) FROM terpLicensePackages
WHERE LicensePackage_BOID = {Constants.Security.Objects.LicensePackage.Id}) ";

            var packageItems = await portal.GetTableAsync(query);                                    

            // With no outdated rows, no script is created or executed.
            if (packageItems.RowCount == 0)
            {
                return;
            }

            using (var script = portal.CreateDBScript())
            {
                for (var i = 0; i < packageItems.RowCount; i++)
                {
                    var packageId = packageItems.GetValueAsInt64(i, "LicensePackage_ID");
                    // All deletions go into one script, which is executed once below.
                    script.AddDeleteItemUnchecked(packageId, Constants.Security.Objects.LicensePackage.Id);
                }

                script.Execute();
            }
        }
    }
}
