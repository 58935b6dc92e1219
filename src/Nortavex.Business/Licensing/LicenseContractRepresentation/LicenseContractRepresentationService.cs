/*
 * Shows a license contract in a spreadsheet control and writes edited quantities back to its
 * business items. LoadContract loads the contract, loads the OnSite or SaaS template and writes
 * the header cells. CalculateState then scans the template's package-code column to map rows to
 * contract lines, and every later call works through that mapping in the returned
 * LicenseRepresentationState. ApplyQuantityRules and UpdateItemPrice react to typed quantities,
 * and SaveContract or SaveContractToDbScript store each mapped row's quantity on its contract
 * line. All cells are on sheet 0 at fixed positions, and the two templates differ only in the
 * price and quantity columns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Business.License;
using Nortavex.Controls.SpreadSheet;
using OblaTec.BW2Browser;
using System.IO;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using System.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseContractRepresentationService 
    {
        /// <summary>
        /// Stops the row scan in CalculateState after this many consecutive rows with an empty
        /// package code, so gaps of fewer than 15 empty rows inside the item list are crossed.
        /// </summary>
        public const int MaxiumumNumberOfEmptyRows = 15;

        /// <summary>
        /// Column positions of a contract line's cells. Amount is column 9 in both templates, while
        /// price and quantity move: OnSite has quantity 7 and price 8, SaaS has price 6 and
        /// quantity 8.
        /// </summary>
        private const int OnSitePriceColumnIndex = 8;
        private const int OnSiteQuantityColumnIndex = 7;
        private const int OnSiteAmountColumnIndex = 9;
        private const int SaaSPriceColumnIndex = 6;
        private const int SaaSQuantityColumnIndex = 8;
        private const int SaaSAmountColumnIndex = 9;

        public const int PackageCodeColumnIndex = 1;
        /// <summary>
        /// First row scanned for package codes; UpdateItemPrice ignores changes above it.
        /// </summary>
        public const int ContractItemsRangeStartRowIndex = 12;
        /// <summary>
        /// Both template files are looked up in the application's startup DLL folder by
        /// GetTemplateFileName.
        /// </summary>
        private const string PrimeOnSiteContractTemplateFilename = "Prime OnSite Contract Template.xlsx";
        private const string PrimeSaaSContractTemplateFilename = "Prime SaaS Contract Template.xlsx";
        /// <summary>
        /// Cell of the OnSite support-type combobox; SaaS contracts leave it untouched both on load
        /// and on save.
        /// </summary>
        private const int SupportTypeColumnIndex = 3;
        private const int SupportTypeRowIndex = 9;

        /// <summary>
        /// Written on load from DateFrom and read back into LicenseContract_DateFrom by
        /// UpdateContractProperties.
        /// </summary>
        private const int StartDateColumnIndex = 5;
        private const int StartDateRowIndex = 6;

        /// <summary>
        /// The sales contract number is only written on load; nothing in this class reads it back.
        /// </summary>
        private const int SalesContractNumberColumnIndex = 3;
        private const int SalesContractNumberRowIndex = 1;

        /// <summary>
        /// Package codes of the two SaaS support rows, which ApplyQuantityRules treats as mutually
        /// exclusive options.
        /// </summary>
        public const string SaaSGoldSupportCode = "STO-OP-GSB";
        public const string SaaSSilverSupportCode = "STO-OP-SSB";

        private readonly Portal portal;
        /// <summary>
        /// Supplies the contract data on load and the active packages total for
        /// GetEarliestAvailableStartDate.
        /// </summary>
        private ILicenseContractDataLoader loader;

        public LicenseContractRepresentationService(Portal portal, ILicenseContractDataLoader licenseContractDataLoader)
        {
            this.portal = portal;
            this.loader = licenseContractDataLoader;
        }

        /// <summary>
        /// The template must be loaded before CalculateState, which reads the package codes from
        /// it. Header cells are written before the state is calculated, and the lines are filled
        /// only when every contract line found a row.
        /// </summary>
        public async Task<LicenseRepresentationState> LoadContract(Nortavex.Controls.SpreadSheet.SpreadSheetControl ssc, long licenseContractId)
        {
            if (ssc == null 
                || licenseContractId == 0)
            {
                // With no control or no contract ID, nothing is loaded and a default state comes
                // back.
                return new LicenseRepresentationState();
            }

            LicenseContract data = await loader.GetContractItemsAsync(licenseContractId);

            LoadTemplate(ssc, data.LicenseContractType);

            FillContractData(ssc, data);

            LicenseRepresentationState state = CalculateState(ssc, data);

            // Outdated means some contract line's package code was not found in the template, so
            // the sheet is replaced by a warning instead of a partial view, and the state is still
            // returned.
            if (state.ContainsOutdatedPackages)
            {
                ShowOutdatedContractWarning(ssc);
                return state;
            }

            FillContractLines(ssc, state, data.Items);

            return state;
        }

        /// <summary>
        /// Header cells are written whatever the mapping turns out to be.
        /// </summary>
        private void FillContractData(SpreadSheetControl ssc, LicenseContract data)
        {
            SetCurrentStartDate(ssc, data.DateFrom);
            ssc.SetCellValue(0, SalesContractNumberColumnIndex, SalesContractNumberRowIndex, data.SalesContractNumber);

            FillContractSupportType(ssc, data.LicenseContractType, data.LicenseContractSupportType);
        }

        private void ShowOutdatedContractWarning(SpreadSheetControl ssc)
        {
            // Clear wipes the loaded template, so only the caption in the top-left cell remains.
            ssc.Clear();
            ssc.SetCellValue(0, 0, 0, portal.Application.StartItem.GetCaptionByKey("OutdatedLicenseContractWarning"));
        }

        private void FillContractSupportType(SpreadSheetControl ssc, LicenseContractType licenseContractType, LicenseContractSupportType licenseContractSupportType)
        {
            // SaaS templates have no support-type cell.
            if (licenseContractType == LicenseContractType.SaaS)
                return;

            // Any value other than Gold is shown as Silver, matching
            // GetLicenseContractSupportType, which reads anything but Gold back as Silver.
            if (licenseContractSupportType != LicenseContractSupportType.Gold)
            {
                licenseContractSupportType = LicenseContractSupportType.Silver;
            }

            // The combobox offers the enum names Silver and Gold, the same text the reader
            // compares against.
            List<string> comboboxValues = new List<string>() { Enum.GetName(typeof(LicenseContractSupportType), LicenseContractSupportType.Silver), Enum.GetName(typeof(LicenseContractSupportType), LicenseContractSupportType.Gold) };

            ssc.SetCellCombobox(0, SupportTypeColumnIndex, SupportTypeRowIndex, comboboxValues);
            ssc.SetCellValue(0, SupportTypeColumnIndex, SupportTypeRowIndex, Enum.GetName(typeof(LicenseContractSupportType), licenseContractSupportType));
        }

        public void UpdateContractProperties(LicenseContractBase licenseContract, SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            if (ssc == null 
                || state == null
                || state.Mappings == null
                || state.Mappings.Count == 0)
            {
                return;
            }

            // The start date is copied before the type check, so SaaS contracts get it too.
            licenseContract.Properties["LicenseContract_DateFrom"].Value = GetCurrentStartDate(ssc);

            LicenseContractHelper licenseContractHelper = new LicenseContractHelper();
            // The contract type is taken from the business item's property, not from the state.
            if (licenseContractHelper.ParseLicenseContractType(licenseContract.Properties["LicenseContract_Type"].ValueAsString) == LicenseContractType.SaaS)
                return;

            licenseContract.Properties["LicenseContract_SupportType"].Value = GetLicenseContractSupportType(ssc);
        }

        private LicenseContractSupportType GetLicenseContractSupportType(SpreadSheetControl ssc)
        {
            // Empty or unknown text falls back to Silver, and the comparison ignores case, so
            // "gold" counts as Gold.
            var supportType = ssc.GetCellValue(0, SupportTypeColumnIndex, SupportTypeRowIndex);

            LicenseContractSupportType licenseContractSupportType = LicenseContractSupportType.Silver;
            if ("Gold".Equals(supportType, StringComparison.InvariantCultureIgnoreCase))
            {
                licenseContractSupportType = LicenseContractSupportType.Gold;
            }

            return licenseContractSupportType;
        }

        public void SaveContract(LicenseOverview overview, SpreadSheetControl ssc, long licenseContractId, LicenseRepresentationState state)
        {
            if (ssc == null
                || state == null
                || state.Mappings == null
                || state.Mappings.Count == 0)
            {
                return;
            }

            // Quantities are gathered before the contract is opened, so a duplicate line ID throws
            // before any item is opened or any script is built.
            var dictIdQuantity = GetContractItemsToSave(ssc, state);

            LicenseContractBase licenseContract = null;
            try
            {
                licenseContract = (LicenseContractBase)overview.OpenItem(licenseContractId);

                using (DBScript dbs = portal.CreateDBScript())
                {
                    // Item quantity updates, the header properties and the contract save all go
                    // into one transaction-wrapped script and reach the database only at Execute.
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();

                    foreach (var item in dictIdQuantity)
                    {
                        UpdateLicenseContractItemToDbScript(dbs, licenseContract, item.Key, item.Value);
                    }

                    // Header properties are set after the items are queued and before the
                    // contract's own save is added to the script.
                    UpdateContractProperties(licenseContract, ssc, state);

                    licenseContract.SaveAndCloseToDBScript(dbs);
                    dbs.Execute();
                }
            }
            finally
            {
                // Closes the contract whether or not saving threw.
                BusinessItem.CloseItemIfOpen(licenseContract);
            }

            // Reached only when nothing threw, so a failed save leaves the sheet marked modified.
            ssc.Modified = false;
        }

        /// <summary>
        /// Queues only the line quantity updates into the caller's script. It neither sets header
        /// properties nor executes the script, so the caller does both, and Modified is reset here
        /// before the script has run.
        /// </summary>
        public void SaveContractToDbScript(LicenseContractBase licenseContract, DBScript dbs, SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            if (ssc == null
               || state == null
               || state.Mappings == null
               || state.Mappings.Count == 0)
            {
                return;
            }

            var dictIdQuantity = GetContractItemsToSave(ssc, state);

            foreach (var item in dictIdQuantity)
            {
                UpdateLicenseContractItemToDbScript(dbs, licenseContract, item.Key, item.Value);
            }

            ssc.Modified = false;
        }

        public void ApplyQuantityRules(SpreadSheetControl ssc, LicenseRepresentationState state, CellChanged cellChanged)
        {
            // Computed before the null check, so it falls back to the SaaS column when state is
            // null.
            int quantityColumnIndex = state != null && state.LicenseContractType == LicenseContractType.OnSite 
                ? OnSiteQuantityColumnIndex 
                : SaaSQuantityColumnIndex;

            // The rules apply only to SaaS sheets and only to edits of the quantity column on
            // sheet 0.
            if (state == null 
                || state.LicenseContractType == LicenseContractType.OnSite 
                || cellChanged.ColumnIndex != quantityColumnIndex 
                || cellChanged.SheetIndex != 0)
            {
                return;
            }

            bool isGoldSupport = SaaSGoldSupportCode.Equals(ssc.GetCellValue(0, PackageCodeColumnIndex, cellChanged.RowIndex));
            bool isSilverSupport = SaaSSilverSupportCode.Equals(ssc.GetCellValue(0, PackageCodeColumnIndex, cellChanged.RowIndex));

            // Support rows accept only 0 or 1. Typing 3 in the Gold row resets it to 0. Typing 1
            // there while the Silver row holds 1 sets the Silver row to 0.
            if (isGoldSupport || isSilverSupport)
            {
                int quantity = GetContractLinePackageQuantity(ssc, cellChanged.RowIndex, state.LicenseContractType);

                if(quantity != 0 && quantity != 1)
                {
                    ssc.SetCellValue(0, cellChanged.ColumnIndex, cellChanged.RowIndex, 0);
                }

                if(quantity == 1)
                {
                    var packageCodeToCheck = isGoldSupport ? SaaSSilverSupportCode : SaaSGoldSupportCode;
                    // The other support code must sit in a mapped row, because First throws
                    // InvalidOperationException when none matches.
                    int anotherSupportTypeIndex = GetPackageCodes(ssc, state).Where(x => x.Value.Equals(packageCodeToCheck)).Select(x => x.Key).First();
                    if(GetContractLinePackageQuantity(ssc, anotherSupportTypeIndex, state.LicenseContractType) != 0)
                    {
                        ssc.SetCellValue(0, cellChanged.ColumnIndex, anotherSupportTypeIndex, 0);
                    }
                }
            }
        }

        /// <summary>
        /// Maps each mapped row index to the package code text in that row; unmapped template rows
        /// are left out.
        /// </summary>
        public Dictionary<int, string> GetPackageCodes(SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            var dictIndexPackageCode = new Dictionary<int, string>();

            foreach (var index in state.Mappings.Keys)
            {
                var packageCode = ssc.GetCellValue(0, PackageCodeColumnIndex, index);
                dictIndexPackageCode.Add(index, packageCode);
            }

            return dictIndexPackageCode;
        }

        /// <summary>
        /// Recomputes a line's price and amount after its quantity cell changes.
        /// </summary>
        public void UpdateItemPrice(ILicensePriceProvider priceProvider, SpreadSheetControl ssc, LicenseRepresentationState state, CellChanged cellChanged)
        {
            int quantityColumnIndex = state != null && state.LicenseContractType == LicenseContractType.OnSite
                ? OnSiteQuantityColumnIndex 
                : SaaSQuantityColumnIndex;

            // Ignores edits outside sheet 0, outside the quantity column, outside rows 12 to
            // state.ContractItemsRangeEndRowIndex, or on rows with no contract line.
            if (state == null 
                || state.Mappings == null 
                || cellChanged.ColumnIndex != quantityColumnIndex
                || cellChanged.SheetIndex != 0
                || cellChanged.RowIndex < ContractItemsRangeStartRowIndex
                || cellChanged.RowIndex > state.ContractItemsRangeEndRowIndex
                || !state.Mappings.ContainsKey(cellChanged.RowIndex))
            {
                return;
            }

            int quantity = GetContractLinePackageQuantity(ssc, cellChanged.RowIndex, state.LicenseContractType);
            long packageNortaVexId = state.Mappings[cellChanged.RowIndex].PackageNortavexId;
            // The unit price is looked up for the package NortavexID and the new quantity. For
            // example, a price of 12.50 and a quantity of 4 give an amount of 50.00 in the amount
            // column.
            decimal actualPrice = priceProvider.GetPackagePrice(packageNortaVexId, quantity);

            if (state.LicenseContractType == LicenseContractType.OnSite)
            {
                ssc.SetCellValue(0, OnSitePriceColumnIndex, cellChanged.RowIndex, actualPrice);
                ssc.SetCellValue(0, OnSiteAmountColumnIndex, cellChanged.RowIndex, actualPrice * quantity);
            }
            else
            {
                ssc.SetCellValue(0, SaaSPriceColumnIndex, cellChanged.RowIndex, actualPrice);
                ssc.SetCellValue(0, SaaSAmountColumnIndex, cellChanged.RowIndex, actualPrice * quantity);
            }
        }

        /// <summary>
        /// Reads the start date cell that SetCurrentStartDate writes.
        /// </summary>
        public DateTime GetCurrentStartDate(SpreadSheetControl ssc)
        {
            return ssc.GetCellValueAsDateTime(0, StartDateColumnIndex, StartDateRowIndex);
        }

        public void SetCurrentStartDate(SpreadSheetControl ssc, DateTime date)
        {
            ssc.SetCellValue(0, StartDateColumnIndex, StartDateRowIndex, date);
        }

        /// <summary>
        /// Sums the amount cells of all mapped rows and compares the sum with the loader's total
        /// for active contract packages. The flag passed on is true when the sheet's total is below
        /// the active total, so 800 against 1000 gives true; the date rule itself is in
        /// LicenseContractHelper.
        /// </summary>
        public DateTime GetEarliestAvailableStartDate(SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            decimal currentContractPackagesAmount = GetCurrentPackagesTotalAmount(ssc, state);
            decimal totalActiveContractPackagesAmount = loader.LoadActiveLicenseContractPackagesTotalAmount();
            var isCurrentAmountHigher = currentContractPackagesAmount < totalActiveContractPackagesAmount;

            Licensing.LicenseContractHelper licenseContractHelper = new LicenseContractHelper();

            return licenseContractHelper.GetEarliestDateAvailable(isCurrentAmountHigher);
        }

        /// <summary>
        /// Maps contract line ID to quantity for all mapped rows. Two rows mapped to the same line
        /// would give conflicting quantities, so this logs and throws InvalidOperationException
        /// rather than keep one; CalculateState only logs such duplicates.
        /// </summary>
        private Dictionary<long, int> GetContractItemsToSave(SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            var dictIdQuantity = new Dictionary<long, int>();

            foreach (var item in state.Mappings)
            {
                var quantity = GetContractLinePackageQuantity(ssc, item.Key, state.LicenseContractType);
                if (dictIdQuantity.ContainsKey(item.Value.ContractLineId))
                {
                    var code = ssc.GetCellValue(0, PackageCodeColumnIndex, item.Key);
                    var exceptionMessage = $"License contract spreadsheet mappings contains same license contract item more than once. Line id [{item.Value.ContractLineId}], package id [{item.Value.PackageNortavexId}], package code [{code}]";
                    ts.Error1(exceptionMessage);
                    throw new InvalidOperationException(exceptionMessage);
                }
                dictIdQuantity.Add(item.Value.ContractLineId, quantity);
            }

            return dictIdQuantity;
        }

        /// <summary>
        /// Amount cells that cannot be parsed add 0.
        /// </summary>
        private decimal GetCurrentPackagesTotalAmount(SpreadSheetControl ssc, LicenseRepresentationState state)
        {
            decimal totalAmount = 0;
            foreach (var item in state.Mappings)
            {
                var amount = GetContractLinePackageAmount(ssc, item.Key, state.LicenseContractType);
                totalAmount = totalAmount + amount;
            }

            return totalAmount;
        }

        /// <summary>
        /// Reads column 8 for SaaS and column 7 otherwise. Text that is not an integer is
        /// overwritten with 0 in the cell and 0 is returned; exceptions other than FormatException
        /// propagate.
        /// </summary>
        private int GetContractLinePackageQuantity(SpreadSheetControl ssc, int rowIndex, LicenseContractType licenseContractType)
        {
            var quantityColumnIndex = licenseContractType == LicenseContractType.SaaS ? SaaSQuantityColumnIndex : OnSiteQuantityColumnIndex;
            int quantity = 0;
            try
            {
                quantity = ssc.GetCellValueAsInt32(0, quantityColumnIndex, rowIndex);
            }
            catch (FormatException)
            {
                ssc.SetCellValue(0, quantityColumnIndex, rowIndex, 0);
            }

            return quantity;
        }

        /// <summary>
        /// Both types read amount column 9, held in a variable named quantityColumnIndex. Text that
        /// cannot be parsed gives 0 and, unlike quantities, the cell is left as it is.
        /// </summary>
        private decimal GetContractLinePackageAmount(SpreadSheetControl ssc, int rowIndex, LicenseContractType licenseContractType)
        {
            var quantityColumnIndex = licenseContractType == LicenseContractType.SaaS ? SaaSAmountColumnIndex : OnSiteAmountColumnIndex;
            decimal amount = 0;
            try
            {
                amount = ssc.GetCellValueAsDecimal(0, quantityColumnIndex, rowIndex);
            }
            catch (FormatException)
            {
            }

            return amount;
        }

        /// <summary>
        /// Opens the line as a child of the contract, sets its quantity and queues its save into
        /// dbs, so nothing is written until the script executes. The finally block closes the item
        /// if opening or saving failed.
        /// </summary>
        private void UpdateLicenseContractItemToDbScript(DBScript dbs, BusinessItem licenseContract, long licenseContractItemId, int quantity)
        {
            BusinessItem item = null;
            try
            {
                item = licenseContract.OpenItem(licenseContractItemId);
                item.Properties["LicenseContractItem_Quantity"].Value = quantity;
                item.SaveAndCloseToDBScript(dbs);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// Replaces the whole control content with the template, so earlier content is lost.
        /// </summary>
        public void LoadTemplate(SpreadSheetControl ssc, LicenseContractType licenseContractType)
        {
            byte[] templateContent = LoadTemplateContent(licenseContractType);
            ssc.LoadContent(templateContent);
        }

        private byte[] LoadTemplateContent(LicenseContractType licenseContractType)
        {
            return OblaTec.BW2Browser.BusinessObjects.FileManager.GetFileBytes(GetTemplateFileName(licenseContractType));
        }

        
        /// <summary>
        /// Contract types other than SaaS and OnSite throw ArgumentException.
        /// </summary>
        private string GetTemplateFileName(LicenseContractType licenseContractType)
        {
            string path = portal.Application.StartupDllPath;

            switch (licenseContractType)
            {
                case LicenseContractType.SaaS:
                    return Path.Combine(path, PrimeSaaSContractTemplateFilename);
                case LicenseContractType.OnSite:
                    return Path.Combine(path, PrimeOnSiteContractTemplateFilename);
                default:
                    throw new ArgumentException("licenseContractType");
            }
        }

        /// <summary>
        /// Scans down from row 12 and maps each row whose package code is a key of data.Items to
        /// that item's line ID and package NortavexID; codes not in the contract stay unmapped. For
        /// example, with codes on rows 12 to 20 and none after, the scan stops once rows 21 to 35
        /// have been read empty.
        /// </summary>
        private LicenseRepresentationState CalculateState(SpreadSheetControl ssc, LicenseContract data)
        {
            var spreadSheetItemsMapping = new Dictionary<int, LicenseContractSpreadsheetItem>();

            int rowIndex = ContractItemsRangeStartRowIndex;
            int firstNonEmptyRowIndex = 0;
            int quantityMissingLineSequentialEmptyRowsCount = 0;
            while (quantityMissingLineSequentialEmptyRowsCount < MaxiumumNumberOfEmptyRows)
            {
                var packageCode = ssc.GetCellValue(0, PackageCodeColumnIndex, rowIndex);
                if (string.IsNullOrEmpty(packageCode))
                {
                    quantityMissingLineSequentialEmptyRowsCount++;
                }
                else
                {
                    quantityMissingLineSequentialEmptyRowsCount = 0;
                    if (data.Items.ContainsKey(packageCode))
                    {
                        // Overwritten at each match, so it ends holding the row of the last mapped
                        // package, or 0 if no row matched.
                        firstNonEmptyRowIndex = rowIndex;
                        spreadSheetItemsMapping.Add(rowIndex, new LicenseContractSpreadsheetItem(data.Items[packageCode].ContractLineId, data.Items[packageCode].PackageNortavexId));
                    }
                }
                rowIndex++;
            }

            bool containsOutdatedPackages = false;
            // Any contract item without a mapped row marks the state outdated, which makes
            // LoadContract show the warning instead of the lines.
            foreach (var contractItem in data.Items.Values)
            {
                if (!spreadSheetItemsMapping.Where(x => x.Value.ContractLineId == contractItem.ContractLineId).Any())
                {
                    containsOutdatedPackages = true;
                    ts.Error1("Failed to found spreadsheet line for package [" + contractItem.PackageCode + "]. Skipped");
                }
            }

            // Two rows with the same package code map to the same contract line. Here that is only
            // logged, while GetContractItemsToSave throws on it.
            foreach (var mapping in spreadSheetItemsMapping)
            {
                var ssrows = spreadSheetItemsMapping.Where(x => x.Key != mapping.Key && x.Value.ContractLineId == mapping.Value.ContractLineId);
                if (ssrows.Any())
                {
                    var packageCode = ssc.GetCellValue(0, PackageCodeColumnIndex, mapping.Key);
                    ts.Error1($"Found dublicate contract lines for the same package code [{packageCode}]: {mapping.Value.ContractLineId}, {string.Join(", ", ssrows.Select(x => x.Value.ContractLineId))} ");
                }
            }

            return new LicenseRepresentationState(spreadSheetItemsMapping, data.LicenseContractType, containsOutdatedPackages, firstNonEmptyRowIndex);
        }

        private void FillContractLines(SpreadSheetControl ssc, LicenseRepresentationState state, Dictionary<string, LicenseContractItem> data)
        {
            foreach (var mapping in state.Mappings)
            {
                // Each mapping came from data.Items in CalculateState, so a line with that ID is
                // there.
                LicenseContractItem item = data.Values.Where(x => x.ContractLineId == mapping.Value.ContractLineId).FirstOrDefault();
                FillContractLine(ssc, item, mapping.Key, state.LicenseContractType);
            }
        }

        /// <summary>
        /// Writes price, quantity and amount into the columns of the template for the contract
        /// type.
        /// </summary>
        private void FillContractLine(SpreadSheetControl ssc, LicenseContractItem item, int rowIndex, LicenseContractType licenseContractType)
        {
            if (licenseContractType == LicenseContractType.OnSite)
            {
                ssc.SetCellValue(0, OnSitePriceColumnIndex, rowIndex, item.Price);
                ssc.SetCellValue(0, OnSiteQuantityColumnIndex, rowIndex, item.Quantity);
                ssc.SetCellValue(0, OnSiteAmountColumnIndex, rowIndex, item.Amount);
            }
            else
            {
                ssc.SetCellValue(0, SaaSPriceColumnIndex, rowIndex, item.Price);
                ssc.SetCellValue(0, SaaSQuantityColumnIndex, rowIndex, item.Quantity);
                ssc.SetCellValue(0, SaaSAmountColumnIndex, rowIndex, item.Amount);
            }
        }

        /// <summary>
        /// Trace source for the Error1 messages that CalculateState and GetContractItemsToSave log.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Licensing");
    }
}
