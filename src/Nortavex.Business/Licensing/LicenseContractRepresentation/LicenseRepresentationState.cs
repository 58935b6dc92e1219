/*
 * Immutable snapshot of a contract's representation: int-keyed spreadsheet item mappings, the
 * contract type, an outdated-packages flag and the end row index of the items range.
 */
using System.Collections.Generic;
using Nortavex.Business.License;

namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseRepresentationState {
        public Dictionary<int, LicenseContractSpreadsheetItem> Mappings { get; private set; }
        public LicenseContractType LicenseContractType { get; private set; }
        public bool ContainsOutdatedPackages { get; private set; }
        public int ContractItemsRangeEndRowIndex { get; private set; }

        /// <summary>
        /// The default state has an empty, non-null Mappings. The other properties keep their type
        /// defaults: false, 0 and the enum's zero value.
        /// </summary>
        public LicenseRepresentationState() {
            Mappings = new Dictionary<int, LicenseContractSpreadsheetItem>();
        }

        /// <summary>
        /// The dictionary passed in is stored as-is, so later changes the caller makes to it show
        /// through Mappings.
        /// </summary>
        public LicenseRepresentationState(Dictionary<int, LicenseContractSpreadsheetItem> mappings, LicenseContractType licenseContractType, bool containsOutdatedPackages, int contractItemsRangeEndRowIndex) {
            Mappings = mappings;
            LicenseContractType = licenseContractType;
            ContainsOutdatedPackages = containsOutdatedPackages;
            ContractItemsRangeEndRowIndex = contractItemsRangeEndRowIndex;
        }

    }
}
