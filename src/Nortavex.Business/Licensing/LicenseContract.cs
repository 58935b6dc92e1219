/*
 * Backs a license contract opened under a license overview and hands pricing, sending and revoking
 * of requests to that parent, which each such operation checks for first. Before a hosted save,
 * the start date in the items spreadsheet is raised to the earliest allowed date. The status
 * dimension decides whether the contract can be edited: sending sets it to Released and revoking
 * sets it back to In Process.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Threading.Tasks;
using OblaTec.BusinessSuite;
using Nortavex.Business.Licensing.LicenseContractRepresentation;
using Nortavex.Controls.SpreadSheet;

namespace Nortavex.Business.Licensing
{
  public class LicenseContract : LicenseContractBase
  {
    private LicenseOverview overview;

    protected override void OnCreate()
    {
      base.OnCreate();
      // Null when there is no parent or the parent is not a LicenseOverview; AssertLicenseOverview
      // checks this field.
      overview = this.Parent != null ? this.Parent as LicenseOverview : null;
    }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            // Without a host there is no spreadsheet control, so the date check is skipped and the
            // save goes ahead unchanged.
            if (this.Host != null)
            {
                var licenseContractRepresentationService = this.GetLicenseContractRepresentationService();
                var spreadSheetControl = (SpreadSheetControl)this.Host[ItemsSpreadsheetName];

                DateTime earliestAvailableStartDate = licenseContractRepresentationService.GetEarliestAvailableStartDate(spreadSheetControl, this.state);
                // Only an earlier date is corrected; a start date on or after the earliest allowed
                // one is kept as entered.
                if (licenseContractRepresentationService.GetCurrentStartDate(spreadSheetControl) < earliestAvailableStartDate)
                {
                    licenseContractRepresentationService.SetCurrentStartDate(spreadSheetControl, earliestAvailableStartDate);
                    ShowInformation<IInteractive>("LicenseContractDateUpdated");
                }
            }
        }

        public override decimal GetPackagePrice(long packageId, int quantity)
    {
      this.AssertLicenseOverview();
      return overview.GetPackagePrice(packageId, quantity);
    }

    [CallableAction(ActionMode: CallableActionMode.None)]
    public async Task SendLicenseRequest()
    {
      // Saving first lets the overview send the stored state of the contract; if sending throws,
      // the status is not changed and the form stays open.
      this.Save();

      this.AssertLicenseOverview();
      await this.overview.SendLicenseRequest(this);

      this.Properties["LicenseContract_Status_Dimension_ID"].Value = Constants.Security.Dimensions.LicenseContractStatusReleased.Id;
      this.Save();
      this.ShowInformation<IInteractive>("RequestSent");
      this.Close();
    }

    [CallableAction(ActionMode: CallableActionMode.None)]
    public async Task RevokeLicenseRequest()
    {
      this.Save();

      this.AssertLicenseOverview();
      bool revokeResult = await this.overview.RevokeLicenseRequest(ID);

      if (!revokeResult)
      {
        this.ShowInformation<IInteractive>("LicenseRequestRevokeFailed");
        return;
      }

      // Reached only when the overview reports success; the contract then becomes editable again
      // for non-developers through SetReadOnly.
      this.Properties["LicenseContract_Status_Dimension_ID"].ManagedValue = Constants.Security.Dimensions.LicenseContractStatusInProcess.Id;
      this.Save();

      this.ShowInformation<IInteractive>("RequestRevoked");
    }

    private void AssertLicenseOverview()
    {
      if (this.overview == null)
      {
        throw new InvalidOperationException("License operations should be done from license overview");
      }
    }

    protected override void SetReadOnly()
    {
      base.SetReadOnly();
      // A read-only result from the base is kept; otherwise solution developers can always edit,
      // and other users only while the status is In Process.
      this.ReadOnly = this.ReadOnly || (!Portal.User.IsSolutionDeveloper &&
                                            this.Properties["LicenseContract_Status_Dimension_ID"].ValueAsInt64 != Constants.Security.Dimensions.LicenseContractStatusInProcess.Id);
    }

        protected override ILicenseContractDataLoader GetLicenseContractRepresentationServiceDataLoader()
        {
            return new LicenseContractDataLoader(this.Portal);
        }
    }
}
