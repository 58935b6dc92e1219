/*
 * Provides the shared base for license contract business objects. It keeps four runtime totals
 * (amount, database quota, archive quota, company count) computed by SQL over the contract's items
 * and package quantities, and links an items spreadsheet to a representation service. Opening an
 * item queues two queries keyed by the item ID, and OnAfterOpen passes their tables to
 * UpdateRuntimeTotals. Updates to contract items on the server rerun the same queries. After
 * layout, InitSpreadSheetControl loads the contract into the spreadsheet and stores the returned
 * state, which cell edits, property updates and saving then hand back to the service.
 */
namespace Nortavex.Business.Licensing
{
    using System;
    using System.Collections;
    using System.Diagnostics;
    using System.Threading.Tasks;
    using OblaTec.BW2Browser.BusinessObjects;
    using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BW2Browser.Infos;
    using static OblaTec.BW2Browser.Infos.PropertyInfo;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BusinessSuite;
    using Nortavex.Business.License;
    using Nortavex.Business.Licensing.LicenseContractRepresentation;
    using Nortavex.Controls.SpreadSheet;
    using Nortavex.Diagnostics.Extensions;

    public abstract class LicenseContractBase : BusinessSuiteBase, ILicensePriceProvider
    {
        /// <summary>
        /// Host control name used to find the items spreadsheet; printing, read-only handling,
        /// loading and saving all look the control up by this name.
        /// </summary>
        protected const string ItemsSpreadsheetName = "SSCItems";

        protected static readonly TraceSource ts = new TraceSource("Business.Licensing");

        /// <summary>
        /// Set by InitSpreadSheetControl and null until layout completes or after a failed load;
        /// every service call receives it as it stands, including null.
        /// </summary>
        protected LicenseContractRepresentation.LicenseRepresentationState state;

        /// <summary>
        /// Called each time GetLicenseContractRepresentationService runs, so it is asked for a
        /// loader on every cell change, property update and save.
        /// </summary>
        protected abstract ILicenseContractDataLoader GetLicenseContractRepresentationServiceDataLoader();

        /// <summary>
        /// Implements ILicensePriceProvider; the object itself is passed to UpdateItemPrice when an
        /// item cell changes.
        /// </summary>
        public abstract decimal GetPackagePrice(long packageId, int quantity);

        protected override void OnCreate()
        {
            base.OnCreate();

            // These four runtime properties are filled by UpdateRuntimeTotals after opening and
            // after server updates to contract items.
            this.Properties.Add("Runtime_TotalAmount", BusinessPropertyDataTypeEnum.tDecimal, true, ContentType.ctNormal);
            this.Properties.Add("Runtime_DatabaseQuotaMb", BusinessPropertyDataTypeEnum.tInteger, true, ContentType.ctNormal);
            this.Properties.Add("Runtime_ArchiveQuotaMb", BusinessPropertyDataTypeEnum.tInteger, true, ContentType.ctNormal);
            this.Properties.Add("Runtime_NumberOfCompanies", BusinessPropertyDataTypeEnum.tInteger, true, ContentType.ctNormal);

            // The key must match the case in OnMenuItemClick and the Menus lookup that puts this
            // item on the spreadsheet toolbar.
            this.Menus.Add("PrintLicenseContract", "Print", "print");
        }

        public static void OnOpenItemInternal(long ItemID, BusinessObjectInfo boi, DBScript dbs)
        {
            // Table names are prefixed with the item ID, so for item 42 OnAfterOpen reads back
            // "42_TotalAmount" and "42_PackageQuantities" using this.ID.
            dbs.AddSelect(ItemID + "_TotalAmount", GetTotalAmountQuery(ItemID));
            dbs.AddSelect(ItemID + "_PackageQuantities", GetPackageQuantitiesQuery(ItemID));

            ReflectionInfo.InvokeBaseClass();
        }

        protected static string GetTotalAmountQuery(long id)
        {
            // The ID is a long formatted into the SQL, so only digits reach the text; with no
            // items the SUM gives one row holding NULL.
            return string.Format(
            @"SELECT SUM(LicenseContractItem_Amount) AS TotalAmount 
    FROM terpLicenseContractsItems 
    WHERE LicenseContractItem_LicenseContract_ID = {0}",
                id);
        }

        protected static string GetPackageQuantitiesQuery(long id)
        {
            // Amount multiplies each package's per-type quantity by the item quantity, e.g. 2
            // companies per package times 3 items gives 6; MaxQuantity is the largest single
            // per-package quantity of that type.
            return string.Format(
            @"SELECT LicensePackageQuantity_QuantityType, 
    SUM(LicensePackageQuantity_Quantity*LicenseContractItem_Quantity) As Amount,
    MAX(LicensePackageQuantity_Quantity) As MaxQuantity
	FROM terpLicensePackageQuantities 
	LEFT JOIN terpLicenseContractsItems ON LicenseContractItem_LicensePackage_ID = LicensePackageQuantity_LicensePackage_ID
    WHERE LicenseContractItem_LicenseContract_ID = {0}
    GROUP BY LicensePackageQuantity_QuantityType",
                id);
        }

        protected override void OnAfterOpen(ResultSet rs)
        {
            base.OnAfterOpen(rs);

            this.UpdateRuntimeTotals(rs.GetTable(this.ID + "_TotalAmount"), rs.GetTable(this.ID + "_PackageQuantities"));
        }

        protected void UpdateRuntimeTotals(Table tbTotalAmount, Table tbPackageQuantities)
        {
            // Row 0 is the single row of the SUM aggregate.
            this.Properties["Runtime_TotalAmount"].ManagedValue = tbTotalAmount.GetValueAsDecimal(0, "TotalAmount");

            // Resets before the loop so types missing from the result read zero instead of keeping
            // values from an earlier refresh.
            this.Properties["Runtime_DatabaseQuotaMb"].ManagedValue = 0;
            this.Properties["Runtime_ArchiveQuotaMb"].ManagedValue = 0;
            this.Properties["Runtime_NumberOfCompanies"].ManagedValue = 0;

            for (int i = 0; i < tbPackageQuantities.RowCount; i++)
            {
                // Rows are grouped by type, so each type appears at most once and the quota types
                // can be assigned directly.
                LicensePackageQuantityType quantityType = (LicensePackageQuantityType)tbPackageQuantities.GetValueAsInt32(i, "LicensePackageQuantity_QuantityType");
                decimal quantity = tbPackageQuantities.GetValueAsDecimal(i, "Amount");

                switch (quantityType)
                {
                    case LicensePackageQuantityType.DatabaseQuotaMb:
                        this.Properties["Runtime_DatabaseQuotaMb"].ManagedValue = quantity;
                        break;
                    case LicensePackageQuantityType.ArchiveQuotaMb:
                        this.Properties["Runtime_ArchiveQuotaMb"].ManagedValue = quantity;
                        break;
                    case LicensePackageQuantityType.NumberOfCompanies:
                        // Both company types add to the same total: plain companies add the summed
                        // Amount, additional companies add only MaxQuantity, e.g. Amount 3 plus
                        // MaxQuantity 5 gives 8 in either row order.
                        this.Properties["Runtime_NumberOfCompanies"].ManagedValue = this.Properties["Runtime_NumberOfCompanies"].ValueAsInt64 + quantity;
                        break;
                    case LicensePackageQuantityType.NumberOfAdditionalCompanies:
                        this.Properties["Runtime_NumberOfCompanies"].ManagedValue = this.Properties["Runtime_NumberOfCompanies"].ValueAsInt64
                            + tbPackageQuantities.GetValueAsDecimal(i, "MaxQuantity");
                        break;
                    // Types other than the four handled here leave the properties unchanged.
                    default:
                        break;
                }
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only CellChanged events from the items spreadsheet are handled; each one builds a
            // new service, applying quantity rules before repricing the item.
            if ("CellChanged".Equals(e.Name) && ItemsSpreadsheetName.Equals(sender.Name))
            {
                LicenseContractRepresentation.LicenseContractRepresentationService contractService = this.GetLicenseContractRepresentationService();
                SpreadSheetControl lm = (SpreadSheetControl)sender;
                CellChanged cc = (CellChanged)e;

                // Apply rules for quantities
                contractService.ApplyQuantityRules(lm, this.state, cc);

                // Update price
                contractService.UpdateItemPrice(this, lm, this.state, cc);
            }
        }

        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {
            switch (Key)
            {
                // This is the only menu key handled; other keys do nothing.
                case "PrintLicenseContract":
                    this.PrintLicenseContract(ItemsSpreadsheetName);
                    break;
            }
        }

        protected LicenseContractRepresentation.LicenseContractRepresentationService GetLicenseContractRepresentationService()
        {
            // Builds a new service with a fresh loader on every call; nothing is cached between
            // calls.
            return new LicenseContractRepresentationService(this.Portal, this.GetLicenseContractRepresentationServiceDataLoader());
        }

        private void PrintLicenseContract(string spreadSheetControlName)
        {
            // Does nothing when the host has no such control; otherwise the captioned "License"
            // text becomes the print document name.
            SpreadSheetControl ss = (SpreadSheetControl)this.Host[spreadSheetControlName];
            if (ss == null)
            {
                return;
            }

            ss.DocumentName = this.GetCaptionByKey("License");
            ss.Print();
        }

        protected override async void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // Runs after the base layout; the method is async void, so errors from LoadContract
            // are caught inside InitSpreadSheetControl.
            await this.InitSpreadSheetControl();   
        }

        protected async Task InitSpreadSheetControl()
        {
            // With no host or no spreadsheet, no setup happens and state keeps its previous value.
            if (this.Host != null)
            {
                var ss = (SpreadSheetControl)this.Host[ItemsSpreadsheetName];

                if (ss != null)
                {
                    SpreadSheetControlSettings settings = new SpreadSheetControlSettings();
                    settings.ShowRowHeaders = false;
                    settings.ShowColumnHeaders = false;

                    ss.ApplySettings(settings);
                    
                    // Add toolbar buttons
                    var t = ss.ToolBar;
                    // Adds a new toolbar cell and places the print menu item in it.
                    int cell = t.AddCell(false);
                    t.Add(this.Menus["PrintLicenseContract"], true, cell);

                    try
                    {
                        // A load failure is logged and state is cleared, so the read-only check
                        // below takes effect.
                        this.state = await this.GetLicenseContractRepresentationService().LoadContract(ss, this.ID);
                    }
                    catch (Exception ex)
                    {
                        ts.Error(ex, "Failed to load license contract spreadsheet");

                        this.state = null;
                    }

                    // A missing state, or one with no mappings, makes the whole object read-only;
                    // otherwise ReadOnly keeps its current value.
                    if (this.state == null || this.state.Mappings == null || this.state.Mappings.Count == 0)
                    {
                        this.ReadOnly = true;
                    }

                    this.SetReadOnly();
                }
            }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            // A status change reapplies SetReadOnly so the spreadsheet follows the object's
            // ReadOnly flag.
            if (sender.Name.Equals("LicenseContract_Status_Dimension_ID", StringComparison.InvariantCultureIgnoreCase))
            {
                this.SetReadOnly();
            }
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            if (this.Host == null)
            {
                return;
            }

            SpreadSheetControl ss = (SpreadSheetControl)this.Host[ItemsSpreadsheetName];
            if (ss == null)
            {
                return;
            }

            // Copies the object's flag onto the spreadsheet after the base logic has run.
            ss.ReadOnly = this.ReadOnly;
        }

        protected override void OnCheckForSave(ref bool DontSave, ref bool Cancel)
        {
            // Pushes spreadsheet values into properties before the base check, so that check sees
            // current edits; OnBeforeSave repeats this for the same reason.
            this.UpdateSpreadSheetProperties();

            base.OnCheckForSave(ref DontSave, ref Cancel);
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            this.UpdateSpreadSheetProperties();

            base.OnBeforeSave(ref Cancel);
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            // Without a host or spreadsheet, only the base save runs and no item rows are
            // scripted.
            if (this.Host == null || this.Host[ItemsSpreadsheetName] == null)
            {
                return;
            }

            SpreadSheetControl ss = (SpreadSheetControl)this.Host[ItemsSpreadsheetName];
            // State may be null here if loading failed; the service receives it unchanged.
            this.GetLicenseContractRepresentationService().SaveContractToDbScript(this, dbs, ss, this.state);
        }

        /// <summary>
        /// Unlike OnSaveInternal, this does not check the control, so a missing spreadsheet reaches
        /// the service as null.
        /// </summary>
        protected virtual void UpdateSpreadSheetProperties()
        {
            if (this.Host == null)
            {
                return;
            }

            var ss = (SpreadSheetControl)this.Host[ItemsSpreadsheetName];

            this.GetLicenseContractRepresentationService().UpdateContractProperties(this, ss, this.state);
        }

        protected override void OnServerEventItemUpdated(long itemId, BusinessObjectInfo boi)
        {
            base.OnServerEventItemUpdated(itemId, boi);

            // Updates are ignored once the object is closed or has no host.
            if (this.IsClosed || this.Host == null)
            {
                return;
            }

            // Only contract item updates refresh totals; tables[0] and tables[1] follow the order
            // of the two queries passed in.
            if (boi.ID == Constants.Security.Objects.LicenseContractItem.Id)
            {
                var tables = this.Portal.GetTables(
                    GetTotalAmountQuery(this.ID),
                    GetPackageQuantitiesQuery(this.ID)
                    );

                this.UpdateRuntimeTotals(tables[0], tables[1]);
            }
        }
    }
}
