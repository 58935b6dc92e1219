/*
 * Replaces the new-item menu of the TGItems grid on a license package with a module picker. The
 * package is saved first, the user picks license modules not yet linked to it, and one
 * package-module relation item is created and saved for each pick. Data errors go to
 * OnDataException.
 */
using System;
using System.Linq;
using Nortavex.Business.License;

namespace Nortavex.Business.Licensing
{
    public class LicensePackage : OblaTec.BusinessSuite.BusinessSuiteBase
    {
        protected override void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            if (sender.Name == "TGItems" && e.Name == "MenuItem.NewItem")
            {
                e.Handled = true;
                TryAddModulesToPackage();
            }

            base.OnControlEvent(sender, e);
        }
        private void TryAddModulesToPackage()
        {
            try
            {
                // Saving gives the package the ID used by the filter and the relation rows; a
                // false result stops here.
                if (this.Save())
                {
                    AddModulesToPackage();
                }
            }
            catch (OblaTec.BW2Browser.BusinessObjects.BW2DataException ex)
            {
                this.OnDataException(ex, false);
            }
        }
        private void AddModulesToPackage()
        {
            if (this.ReadOnly)
                return;

            var mbb = OblaTec.BW2Browser.Forms.MessageBoxButton.OK;
            // The subquery leaves out modules already linked to this package, so the picker cannot
            // link one twice.
            string filter = " NOT LicenseModule_ID IN (" +
$@"
    SELECT LicensePackageModule_LicenseModule_ID
    FROM terpLicensePackagesModules 
    WHERE LicensePackageModule_LicensePackage_ID = {this.ID})";

            var licenseModuleIds = BrowseMultiSelect(Constants.Security.Objects.LicenseModule.Guid, filter, "", ref mbb, null);

            // mbb is passed by reference and reports the closing button; only OK with at least one
            // selected ID creates relations.
            if (mbb == OblaTec.BW2Browser.Forms.MessageBoxButton.OK && licenseModuleIds.Any())
            {
                foreach (var id in licenseModuleIds)
                {
                    var bi = this.CreateItem(Constants.Security.Objects.LicenseModuleToPackageRelation.Guid, false);
                    bi.Properties["LicensePackageModule_LicensePackage_ID"].Value = this.ID;
                    bi.Properties["LicensePackageModule_LicenseModule_ID"].Value = id;
                    bi.SaveAndClose();
                }
            }
        }
    }
}
