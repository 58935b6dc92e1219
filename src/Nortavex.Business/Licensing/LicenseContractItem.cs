/*
 * Represents one line of a license contract. When the item opens, it loads the NortavexId of the
 * linked package. When quantity or price is edited, it keeps the amount equal to quantity times
 * price, and a quantity change also gets a new price through the parent contract. The item can be
 * edited only when its parent contract can.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Licensing
{
  public class LicenseContractItem : BusinessSuiteBase
  {
    private LicenseContractBase contract;

    protected virtual long PackageNortavexId { get; private set; }

    protected override void OnCreate()
    {
      base.OnCreate();

      this.contract = this.Parent != null ? this.Parent as LicenseContractBase : null;
      // Called after contract is assigned, because SetReadOnly reads that field.
      this.SetReadOnly();
    }

    public static void OnOpenItemInternal(long ItemID, BusinessObjectInfo boi, DBScript dbs)
    {
      // The select is named after the item ID, and OnAfterOpen reads it back under ID plus the
      // same suffix, so both names must match.
      dbs.AddSelect(ItemID + "_PackageNortavexId",
        $@"SELECT LicensePackage_NortavexId 
    FROM terpLicenseContractsItems
    INNER JOIN terpLicensePackages ON LicensePackage_ID = LicenseContractItem_LicensePackage_ID
    WHERE LicenseContractItem_ID = {ItemID}");

      ReflectionInfo.InvokeBaseClass();
    }

    protected override void OnAfterOpen(ResultSet rs)
    {
      base.OnAfterOpen(rs);
      Table packageNortavexIdQueryResult = rs.GetTable(ID + "_PackageNortavexId");
      // An item with no matching package keeps PackageNortavexId at 0.
      if (packageNortavexIdQueryResult.RowCount == 0) return;
      this.PackageNortavexId = packageNortavexIdQueryResult.GetValueAsInt64(0, "LicensePackage_NortavexId");
    }

    protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
    {
      base.OnPropertyChanged(sender, OldValue);
      
      if (sender.Name == "LicenseContractItem_Quantity" ||
          sender.Name == "LicenseContractItem_Price")
      {
        // Computed with the price present at this moment; for a quantity change the new price is
        // set below, e.g. quantity 3 at price 10 gives 30 before repricing.
        this.Properties["LicenseContractItem_Amount"].ManagedValue = 
          this.Properties["LicenseContractItem_Quantity"].ValueAsInt32 *
          this.Properties["LicenseContractItem_Price"].ValueAsDecimal;
      }

      if (sender.Name == "LicenseContractItem_Quantity")
      {
        // parent license contract may be in new state if new contract is created first time
        // then all price calculations are not needed

        if (this.ID != 0 && PackageNortavexId != 0)
        {
          this.Properties["LicenseContractItem_Price"].ManagedValue =
            this.GetPackagePrice(PackageNortavexId, sender.ValueAsInt32);
        }
      }
    }

    public decimal GetPackagePrice(long packageId, int quantity)
    {
      this.AssertLicenseContract();
      return contract.GetPackagePrice(packageId, quantity);
    }

    private void AssertLicenseContract()
    {
      if (this.contract == null)
      {
        throw new System.InvalidOperationException("License operations should be done from license overview");
      }
    }


    protected override void SetReadOnly()
    {
      base.SetReadOnly();
      if (this.ReadOnly) return;

      // Runs only when the base left the item editable; it then stays editable only under an
      // existing, editable parent contract.
      this.ReadOnly = (this.contract == null || this.contract.ReadOnly);
    }
  }
}
