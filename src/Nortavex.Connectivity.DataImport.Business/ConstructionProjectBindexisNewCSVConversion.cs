/*
 * Converts each parsed row of the newer project layout into a "project" element added under the
 * "projects" root that CreateRoot creates. WriteItem reads m_Items, which holds the current row's
 * cells, builds the project attributes from fixed columns and then adds detail, category and
 * company-role children through helper methods that read the same m_Items. Cost and date cells
 * pass through GetCostValue and GetDate, which report bad text through _OnError and return empty
 * text, so the row is still kept. Any other exception while building a row is caught in WriteItem,
 * which reports that row and adds nothing from it.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Diagnostics;
using Nortavex.BW2Client.Extensions;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.DataImport {
    /// <summary>
    /// Handles the newer column layout. There are no language, country or contact columns, but it
    /// adds project details, more categories and an end date.
    /// </summary>
    public class ConstructionProjectBindexisNewCSVConversion : CSVConversion {
        /// <summary>
        /// Parallel to AddressColumnOffsets; index i pairs a role code with a block start. The two
        /// arrays must stay aligned.
        /// </summary>
        private readonly string[] AddressRoleTypes = { "2020", "1010", "1020", "1011" };

        /// <summary>
        /// Blocks are 10 columns wide (account fields +0..+9) and are listed in role order, not
        /// column order: role 0 starts at column 21.
        /// </summary>
        private readonly int[] AddressColumnOffsets = { ColumnOffsetArchitect, ColumnOffsetClient,
            ColumnOffsetClientRepresentative, ColumnOffsetClientPrivate };

        /// <summary>
        /// The four company blocks fill columns 1 to 40, so the project fields start after them
        /// with the title at 41; only the id stays at column 0.
        /// </summary>
        private const int ColumnProjectId = 0;
        private const int ColumnTitle = 41;
        private const int ColumnZipCode = 43;
        private const int ColumnCity = 44;
        private const int ColumnParcelNumbers = 45;
        private const int ColumnDescription = 46;
        private const int ColumnConstructionStage = 47;
        /// <summary>
        /// Remarks lie past the detail pairs, whose last name column is 114 + 2*49 = 212.
        /// </summary>
        private const int ColumnRemarks = 214;
        private const int ColumnRegionName = 63;
        /// <summary>
        /// This cell may carry the "Mio CHF" unit text, which GetCostValue strips before parsing.
        /// </summary>
        private const int ColumnCosts = 53;
        /// <summary>
        /// Both date cells go through GetDate, so an empty cell gives an empty attribute instead of
        /// a thrown exception.
        /// </summary>
        private const int ColumnConstructionStartDate = 54;
        private const int ColumnConstructionEndDate = 55;
        private const int ColumnNumberOfBuildings = 56;
        private const int ColumnNumberOfAppartments = 57;
        private const int ColumnNumberOfStoreys = 58;
        private const int ColumnNumberOfStoreysBellow = 59;
        private const int ColumnNumberOfParkingSpaces = 60;
        private const int ColumnNumberSiteArea = 61;
        private const int ColumnNumberVolume = 64;
        private const int ColumnNumberProjectType = 65;
        private const int ColumnNumberProjectGroupCode = 66;
        private const int ColumnNumberProjectGroupName = 67;

        // Project Details
        private const int NumberOfProjectDetails = 1 + 49;
        /// <summary>
        /// Fifty code/name pairs start here; the last one, pair 49, reads its code at 113 + 98 =
        /// 211 and its name at 212.
        /// </summary>
        private const int ColumnProjectDetailId = 113;
        private const int ColumnProjectDetailName = 114;

        // Project categories
        private const int NumberOfCategories = 15;
        /// <summary>
        /// Here the id comes first in each triple, so triple i uses 68+3i for the id, 69+3i for the
        /// name and 70+3i for the parent; the fifteenth ends at 112, just before the details at
        /// 113.
        /// </summary>
        private const int ColumnProjectCategoryId = 68;
        private const int ColumnProjectCategoryName = 69;
        private const int ColumnProjectCategoryParentCategory = 70;

        // Addresses
        private const int ColumnAccountId = 0;
        /// <summary>
        /// Offsets within a 10-column block. ColumnAccountId is 0 because the block start itself
        /// holds the company id, which WriteItem reads without adding a constant.
        /// </summary>
        private const int ColumnAccountName = 1;
        private const int ColumnAccountAddressLine1 = 2;
        private const int ColumnAccountStreet = 3;
        private const int ColumnAccountZipCode = 4;
        private const int ColumnAccountCity = 5;
        private const int ColumnAccountPhone = 6;
        private const int ColumnAccountFax = 7;
        private const int ColumnAccountEmail = 8;
        private const int ColumnAccountWebSite = 9;

        /// <summary>
        /// The start columns of the company blocks, as AddressColumnOffsets lists them.
        /// </summary>
        private const int ColumnOffsetArchitect = 21;
        /// <summary>
        /// The client block takes columns 1 to 10, directly after the project id. The
        /// representative takes 11 to 20, the architect 21 to 30 and the private client 31 to 40.
        /// </summary>
        private const int ColumnOffsetClient = 1;
        private const int ColumnOffsetClientRepresentative = 11;
        private const int ColumnOffsetClientPrivate = 31;

        public ConstructionProjectBindexisNewCSVConversion(DataImportConfig config) : base(config) { }

        protected override void AddSpecificConfigurationSettings(XElement conversionElement) {
            base.AddSpecificConfigurationSettings(conversionElement);
        }

        /// <summary>
        /// WriteItem adds each finished project to the root created here, so m_XMLData must be set
        /// before any row is written.
        /// </summary>
        protected override void CreateRoot() {
            m_XMLData = new XDocument(
                new XElement("projects"));
        }

        protected override void WriteHeader() { }

        /// <summary>
        /// The name is taken from its own column. Unlike the older layout, no prefix is added.
        /// </summary>
        private void AddProjectDetail(XElement project, int codeColumnIndex, int nameColumnIndex) {
            // An empty code cell skips the pair even when its name cell has text. A null name with
            // a present code makes XAttribute throw, and WriteItem then reports the whole row.
            if (!String.IsNullOrEmpty(m_Items[codeColumnIndex])) {
                project.Add(new XElement("projectdetail",
                    new XAttribute("detailtype_code", m_Items[codeColumnIndex]),
                    new XAttribute("detailtype_name", m_Items[nameColumnIndex])));
            }
        }

        private void AddProjectCategory(XElement project, int codeColumnIndex, int nameColumnIndex,
            int prefixColumnIndex) {
            if (!String.IsNullOrEmpty(m_Items[codeColumnIndex])) {
                // A non-empty parent goes in front of both code and name. For example, parent
                // "Bau", code "12" and name "Hochbau" give "Bau:12" and "Bau:Hochbau".
                string prefix = String.IsNullOrEmpty(m_Items[prefixColumnIndex])
                    ? ""
                    : m_Items[prefixColumnIndex] + ":";

                project.Add(new XElement("projectcategory",
                    new XAttribute("category_code", prefix + m_Items[codeColumnIndex]),
                    new XAttribute("category_name", prefix + m_Items[nameColumnIndex])));
            }
        }

        protected override void WriteItem() {
            if (m_Items != null) {
                try {
                    // Each cell read here goes straight into an XAttribute, so one null cell makes
                    // the row fail as a whole. Only the two dates are routed through GetDate.
                    var project = new XElement("project",
                        new XAttribute("id", m_Items[ColumnProjectId]),
                        new XAttribute("externid", m_Items[ColumnProjectId]),
                        new XAttribute("title", m_Items[ColumnTitle]),
                        new XAttribute("postcode", m_Items[ColumnZipCode]),
                        new XAttribute("town", m_Items[ColumnCity]),
                        new XAttribute("district_name", m_Items[ColumnRegionName]),
                        new XAttribute("planstage_code", m_Items[ColumnConstructionStage]),
                        new XAttribute("planstage_name", m_Items[ColumnConstructionStage]),
                        new XAttribute("startdate", GetDate(m_Items[ColumnConstructionStartDate])),
                        new XAttribute("enddate", GetDate(m_Items[ColumnConstructionEndDate])),
                        new XAttribute("structures", m_Items[ColumnNumberOfBuildings]),
                        new XAttribute("apartments", m_Items[ColumnNumberOfAppartments]),
                        new XAttribute("storeys", m_Items[ColumnNumberOfStoreys]),
                        new XAttribute("storeysbellow", m_Items[ColumnNumberOfStoreysBellow]),
                        new XAttribute("parkingspaces", m_Items[ColumnNumberOfParkingSpaces]),
                        new XAttribute("sitearea", m_Items[ColumnNumberSiteArea]),
                        new XAttribute("volume", m_Items[ColumnNumberVolume]),
                        new XAttribute("projecttype_code", m_Items[ColumnNumberProjectType]),
                        new XAttribute("wo_ext_parcel_numbers", m_Items[ColumnParcelNumbers]),
                        new XAttribute("valuedescr", m_Items[ColumnDescription]),
                        new XAttribute("startdescr", m_Items[ColumnRemarks]),
                        new XAttribute("wo_ext_group_code", m_Items[ColumnNumberProjectGroupCode]),
                        new XAttribute("wo_ext_group_name", m_Items[ColumnNumberProjectGroupName])
                    );

                    // Cost
                    string cost = GetCostValue(m_Items[ColumnCosts]);
                    // Unlike the dates, an empty cost leaves the "value" attribute out instead of
                    // writing it empty.
                    if (!String.IsNullOrEmpty(cost)) {
                        project.Add(new XAttribute("value", cost));
                    }


                    // Details
                    for (int i = 0; i < NumberOfProjectDetails; i++) {
                        // Pairs are adjacent, so pair i sits at 113+2i and 114+2i.
                        int offset = i * 2;

                        // Every pair is tried. Empty pairs are skipped inside AddProjectDetail, so
                        // a gap does not stop the pairs after it.
                        AddProjectDetail(project, ColumnProjectDetailId + offset, ColumnProjectDetailName + offset);
                    }

                    // Categories
                    for (int i = 0; i < NumberOfCategories; i++) {
                        // For example, triple 14 reads its id at 110, its name at 111 and its
                        // parent at 112.
                        int offset = i * 3;

                        AddProjectCategory(project, ColumnProjectCategoryId + offset, ColumnProjectCategoryName + offset,
                            ColumnProjectCategoryParentCategory + offset);
                    }

                    // Adresses
                    for (int i = 0; i < AddressColumnOffsets.Length; i++) {
                        // A block with an empty id column produces no company role.
                        if (!String.IsNullOrEmpty(m_Items[AddressColumnOffsets[i]])) {
                            // The role id is the block index i (0 to 3), not a cell value. For
                            // example, i = 2 writes code "1020" for both roletype attributes and
                            // reads the company from columns 11 to 20.
                            project.Add(new XElement("companyrole",
                                new XAttribute("roletype_code", AddressRoleTypes[i]),
                                new XAttribute("roletype_name", AddressRoleTypes[i]),
                                new XAttribute("id", i),
                                new XElement("company",
                                    new XAttribute("id", m_Items[AddressColumnOffsets[i]]),
                                    new XAttribute("name1", m_Items[AddressColumnOffsets[i] + ColumnAccountName]),
                                    new XAttribute("name2", m_Items[AddressColumnOffsets[i] + ColumnAccountAddressLine1]),
                                    new XAttribute("street", m_Items[AddressColumnOffsets[i] + ColumnAccountStreet]),
                                    new XAttribute("postcode", m_Items[AddressColumnOffsets[i] + ColumnAccountZipCode]),
                                    new XAttribute("town", m_Items[AddressColumnOffsets[i] + ColumnAccountCity]),
                                    new XAttribute("phone", m_Items[AddressColumnOffsets[i] + ColumnAccountPhone]),
                                    new XAttribute("fax", m_Items[AddressColumnOffsets[i] + ColumnAccountFax]),
                                    new XAttribute("email", m_Items[AddressColumnOffsets[i] + ColumnAccountEmail]),
                                    new XAttribute("website", m_Items[AddressColumnOffsets[i] + ColumnAccountWebSite]))));
                        }
                    }


                    // Cleared and counted only on success; a failing row stays in m_Items for the
                    // error report.
                    m_XMLData.Root.Add(project);
                    m_Items = null;
                    m_RecordCount++;
                }
                catch (Exception ex) {
                    _OnError(m_Items, ex.Message);
                }
            }
        }

        /// <summary>
        /// The debugger does not step into this method. Parse failures are still caught and
        /// reported here.
        /// </summary>
        [DebuggerStepThrough]
        private string GetCostValue(string cost) {
            // An empty result tells WriteItem to leave out the value attribute.
            if (String.IsNullOrEmpty(cost)) {
                return String.Empty;
            }

            try {
                // Costs are given in millions of francs. The unit text is removed
                // case-insensitively before parsing, so "3 Mio CHF" becomes 3000000.
                string value = "Mio CHF";

                // Matching uses the current culture and ignores case, so "mio chf" is also found.
                // Only the first occurrence is removed.
                int position = cost.IndexOf(value, StringComparison.CurrentCultureIgnoreCase);
                cost = position < 0 ? cost : cost.Remove(position, value.Length);

                // NumberStyles.Number allows leading and trailing white space, so the space left
                // in "3 " still parses. The invariant culture makes "." the decimal separator, so
                // "2.5 Mio CHF" reads as 2.5.
                decimal result = Decimal.Parse(cost, System.Globalization.NumberStyles.Number,
                    System.Globalization.CultureInfo.InvariantCulture);

                // Converts millions to francs, so 2.5 becomes 2500000.
                result *= 1000000;

                // Invariant format keeps the decimal separator as "." whatever the machine
                // culture.
                return result.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
            }
            catch (Exception ex) {
                // At this point cost already has the unit text removed, so the message shows the
                // stripped text rather than the raw cell.
                _OnError(cost, String.Format("Value {0} has incorrect format: {1}", cost, ex.Message));
                return String.Empty;
            }
        }

        /// <summary>
        /// Like GetCostValue, this method is skipped by the debugger when stepping.
        /// </summary>
        [DebuggerStepThrough]
        private string GetDate(string dateValue) {
            // WriteItem still writes startdate or enddate with this empty value.
            if (String.IsNullOrEmpty(dateValue)) {
                return String.Empty;
            }

            // DateTime.Parse uses the current culture, so whether a text counts as valid depends
            // on the machine's regional settings.
            try {
                // The parse only validates the date. The original text is returned unchanged.
                DateTime date = DateTime.Parse(dateValue);
                return dateValue;
            }
            catch (Exception ex) {
                // The error is reported and the attribute is written empty, so the date does not
                // make the row fail.
                _OnError(dateValue, String.Format("Value {0} has incorrect format: {1}", dateValue, ex.Message));
                return String.Empty;
            }
        }
    }
}
