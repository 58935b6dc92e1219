/*
 * Imports license packages from the license contract client service into local tables.
 * UpdatePackages fetches the package structure, either all packages or a chosen set. It drops
 * those whose NortavexID is already stored at the version of the first returned package and
 * creates a package row for each remaining one. It then links each new package to its modules and
 * creates its quantity rows. The link step maps service IDs to new row IDs by querying the package
 * table, so it must run after the packages are saved.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Licensing.LicenseContractRepresentation;

namespace Nortavex.Business.Licensing
{
    public class LicenseModuleManager
    {
        private readonly string token;
        private readonly Portal portal;

        public LicenseModuleManager(string token, Portal portal)
        {
            this.token = token;
            this.portal = portal;
        }

        public async Task UpdatePackages(IEnumerable<long> packages = null)
        {
            var client = ContainerFactory.GetItem<License.ILicenseContractClientService>();
            IEnumerable<License.LicensePackageData> structure;
            // A null argument requests every package; an empty list is passed on to the service as
            // a selection.
            if (packages == null)
            {
                structure = await client.GetLicensePackagesAsync(token);
            }
            else
            {
               structure = await client.GetLicensePackagesAsync(token, packages);
            }


            if (!structure.Any())
            {
                return;
            }


            // The version of the first package is used for the whole set, so existing IDs are
            // compared at that one version only.
            var existingPackages = await this.LoadExistingPackagesWithVersion(structure.First().Version);


            // Where is lazy and re-runs on each later enumeration; since existingPackages was
            // loaded before any row is created, every run yields the same packages. Example: the
            // service returns IDs 10, 11 and 12, and 10 is already stored at that version, so only
            // 11 and 12 go on.
            structure = structure.Where(x => !existingPackages.Contains(x.Id));

            if (!structure.Any())
            {
                return;
            }
            // Package rows must be saved before the relations step, which looks up their row IDs.
            this.CreatePackages(structure);
            await this.CreateModuleToPackageRelations(structure);

        }

        private async Task<IEnumerable<long>> LoadExistingPackagesWithVersion(long version)
        {
            // Returns NortavexIDs, not row IDs, so that they can be compared with the IDs from the
            // service.
            string existingPackagesQuery = $@"SELECT LicensePackage_NortavexID FROM terpLicensePackages WHERE LicensePackage_Version = {version}";

            var existingPackages = await this.portal.GetTableAsync(existingPackagesQuery);
            if (existingPackages.RowCount == 0)
            {
                return Enumerable.Empty<long>();
            }

            var result = new List<long>();

            for (var i = 0; i < existingPackages.RowCount; i++)
            {
                result.Add(existingPackages.GetValueAsInt64(i, "LicensePackage_NortavexID"));
            }
            return result;
        }

        private void CreatePackageQuantity(License.LicensePackageQuantityData packageQuantity, long packageId)
        {
            var packageQuantityItem = this.portal.CreateItem(Constants.Security.Objects.LicensePackageQuantity.Guid);
            packageQuantityItem.Properties["LicensePackageQuantity_QuantityType"].Value = packageQuantity.Type;
            packageQuantityItem.Properties["LicensePackageQuantity_Quantity"].Value = packageQuantity.Quantity;
            packageQuantityItem.Properties["LicensePackageQuantity_NodeOrder"].Value = packageQuantity.Order;
            packageQuantityItem.Properties["LicensePackageQuantity_LicensePackage_ID"].Value = packageId;

            packageQuantityItem.SaveAndClose();
        }

        private void CreatePackages(IEnumerable<License.LicensePackageData> packages)
        {
            foreach (var package in packages)
            {
                var packageItem = this.portal.CreateItem(Constants.Security.Objects.LicensePackage.Guid);
                packageItem.Properties["LicensePackage_Code"].Value = package.Code;
                packageItem.Properties["LicensePackage_Picturename"].Value = package.PictureName;
                packageItem.Properties["LicensePackage_NodeOrder"].Value = package.Order;
                packageItem.Properties["LicensePackage_Version"].Value = package.Version;
                packageItem.Properties["LicensePackage_NortavexID"].Value = package.Id;
                // The name is written only to the caption column of the current user's language.
                packageItem.Properties["Caption_Caption" + this.portal.User.CurrentLanguage].Value = package.Name;

                packageItem.SaveAndClose();
            }
        }

        private async Task CreateModuleToPackageRelations(IEnumerable<License.LicensePackageData> packages)
        {
            var ids = packages.Select(p => p.Id);
            // Maps NortavexID to local package row ID for the packages being imported.
            var packageMappings = await this.GetLicensePackageMappings(ids);
            var moduleMappings = await this.GetLicenseModuleMappings();

            foreach (var package in packages)
            {
                foreach (var module in package.Modules)
                {
                    // Module numbers with no local LicenseModule row are skipped without a
                    // relation.
                    if (moduleMappings.ContainsKey(module))
                    {
                        var moduleToPackageRelation = this.portal.CreateItem(Constants.Security.Objects.LicenseModuleToPackageRelation.Guid);
                        moduleToPackageRelation.Properties["LicensePackageModule_LicensePackage_ID"].Value = packageMappings[package.Id];
                        moduleToPackageRelation.Properties["LicensePackageModule_LicenseModule_ID"].Value = moduleMappings[module];

                        moduleToPackageRelation.SaveAndClose();
                    }
                }

                foreach (var quantity in package.Quantities)
                {
                    // The indexer throws KeyNotFoundException if the package was not found at the
                    // highest stored version.
                    this.CreatePackageQuantity(quantity, packageMappings[package.Id]);
                }            
            }
        }

        private async Task<Dictionary<long, long>> GetLicensePackageMappings(IEnumerable<long> ids)
        {
            // The caller returns before this step when the set is empty, so the IN list holds at
            // least one ID.
            string query = @"SELECT LicensePackage_ID, LicensePackage_NortavexID 
    FROM terpLicensePackages
    WHERE LicensePackage_Version = (SELECT MAX(LicensePackage_Version) FROM terpLicensePackages)
    AND LicensePackage_NortavexID IN (" + string.Join(",", ids) + ")";

            var table = await this.portal.GetTableAsync(query);
            var mappings = new Dictionary<long, long>();
            for (var i = 0; i < table.RowCount; i++)
            {
                // Add throws if two rows of the highest version share a NortavexID.
                mappings.Add(table.GetValueAsInt64(i, "LicensePackage_NortavexID"), table.GetValueAsInt64(i, "LicensePackage_ID"));
            }

            return mappings;
        }

        private async Task<Dictionary<int, long>> GetLicenseModuleMappings()
        {
            string query = $@"SELECT LicenseModule_ID, LicenseModule_Number 
    FROM terpLicenseModules
WHERE LicenseModule_BOID = {Constants.Security.Objects.LicenseModule.Id}";

            var table = await this.portal.GetTableAsync(query);
            var mappings = new Dictionary<int, long>();
            for (var i = 0; i < table.RowCount; i++)
            {
                // Keyed by LicenseModule_Number, which is what package.Modules holds; Add throws
                // on a duplicate number.
                mappings.Add(table.GetValueAsInt32(i, "LicenseModule_Number"), table.GetValueAsInt64(i, "LicenseModule_ID"));
            }

            return mappings;
        }
    }
}
