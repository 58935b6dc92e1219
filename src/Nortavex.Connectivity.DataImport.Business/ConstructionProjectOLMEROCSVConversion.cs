/*
 * Converts OLMERO CSV rows into an XML document with one project element per row. The header row
 * is checked against a column list embedded in the assembly. Each row is then read by position
 * through the Column enum, so a value's meaning depends only on its index. WriteItem builds the
 * project's attributes, deduplicated categories, detail entries, up to 18 company roles and their
 * contacts, and appends the result to the root made by CreateRoot. A row that throws is reported
 * through _OnError and left out of the document.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public class ConstructionProjectOLMEROCSVConversion : CSVConversion
    {
        /// <summary>
        /// Zero-based field positions in a CSV row; indices not listed are never read by name. The
        /// architect entries 45 to 67 are reused for every company block at offsets computed in
        /// WriteItem.
        /// </summary>
        private enum Column
        {
            ProjectId = 0,
            ProjectStartDate = 1,
            Name = 3,
            Remarks = 4,
            ProjectStage = 5,

            // Project types
            ProjectTypeName01 = 6,
            ProjectTypeCode01 = 7,
            ProjectKindName01 = 8,
            ProjectKindCode01 = 9,
             
            ProjectTypeName02 = 10,
            ProjectTypeCode02 = 11,
            ProjectKindName02 = 12,
            ProjectKindCode02 = 13,

            ProjectTypeName03 = 14,
            ProjectTypeCode03 = 15,
            ProjectKindName03 = 16,
            ProjectKindCode03 = 17,

            ProjectTypeName04 = 18,
            ProjectTypeCode04 = 19,
            ProjectKindName04 = 20,
            ProjectKindCode04 = 21,

            ProjectTypeName05 = 22,
            ProjectTypeCode05 = 23,
            ProjectKindName05 = 24,
            ProjectKindCode05 = 25,

            ProjectTypeName06 = 26,
            ProjectTypeCode06 = 27,
            ProjectKindName06 = 28,
            ProjectKindCode06 = 29,


            // Sitecoordinates
            SitePostalCode = 31,
            SiteCity = 32,
            SiteDistrict = 33,
            SiteCanton = 34,
            SitePostalAddress = 35,

            ValueDescription = 36,
            SurfaceM2 = 37,
            NumberOfAppartments = 38,
            NumberOfStoreys = 39,
            NumberOfBuildings = 40,
            RoofType = 41,
            Facade = 42,
            ConstructionType = 43,
            HeatingType = 44,
            ArchitectId01 = 45,
            ArchitectName01 = 46,
            ArchitectDepartment01 = 47,
            ArchitectPostalAddress01 = 48,
            ArchitectCountry01 = 49,
            ArchitectPostalCode01 = 50,
            ArchitectCity01 = 51,
            ArchitectPhone01 = 52,
            ArchitectFax01 = 53,
            ArchitectEmail01 = 54,
            ArchitectWebSite01 = 55,
        
            // Contacts
            Architect01ContactSalutation01 = 56,
            Architect01ContactTitle01 = 58,
            Architect01ContactFirstName01 = 59,
            Architect01ContactLastName01 = 60,
            Architect01ContactFunction01 = 61,

            Architect01ContactSalutation02 = 62,
            Architect01ContactTitle02 = 64,
            Architect01ContactFirstName02 = 65,
            Architect01ContactLastName02 = 66,
            Architect01ContactFunction02 = 67,

            /// <summary>
            /// These fields follow the 18 repeated 23-column company blocks, which occupy columns
            /// 45 to 458.
            /// </summary>
            ConstructionStartDate = 460,
            ParcelNumbers = 461,
            ConstructionAllowedDate = 462,
            Description = 464,
            VolumeM3 = 465,
            PropertyOrRent = 466
        }

        /// <summary>
        /// The four arrays are parallel: entry i pairs the code and name columns of the i-th
        /// project type or kind.
        /// </summary>
        private static readonly Column[] ProjectTypeNameColumns = new[] { Column.ProjectTypeName01, Column.ProjectTypeName02, Column.ProjectTypeName03, Column.ProjectTypeName04, Column.ProjectTypeName05, Column.ProjectTypeName06 };
        private static readonly Column[] ProjectTypeCodeColumns = new[] { Column.ProjectTypeCode01, Column.ProjectTypeCode02, Column.ProjectTypeCode03, Column.ProjectTypeCode04, Column.ProjectTypeCode05, Column.ProjectTypeCode06 };
        private static readonly Column[] ProjectKindNameColumns = new[] { Column.ProjectKindName01, Column.ProjectKindName02, Column.ProjectKindName03, Column.ProjectKindName04, Column.ProjectKindName05, Column.ProjectKindName06 };
        private static readonly Column[] ProjectKindCodeColumns = new[] { Column.ProjectKindCode01, Column.ProjectKindCode02, Column.ProjectKindCode03, Column.ProjectKindCode04, Column.ProjectKindCode05, Column.ProjectKindCode06 };

        private ColumnMapping m_ColumnMapping;

        /// <summary>
        /// Role codes in block order. Index i selects the i-th pair of company blocks, so
        /// reordering this array changes which columns each code is read from.
        /// </summary>
        private readonly string[] AddressRoleTypes = { "2020", // Vermesser
            "1010",	// Bauherr
			"1020", // Grundeigentümer
			"3040", // Geologe
			"3050", // Ing. für Tragwerke
			"3020", // Architekt
            "4010",	// Ing.+Architekten für HLKS
			"4020", // Ing.+Architekten für Elt.
			"4040" // Ing.+Architekten für Km.
        };

        public ConstructionProjectOLMEROCSVConversion(DataImportConfig config) : base(config)
        {
            // The structure resource is read once per conversion instance; a missing or malformed
            // resource throws here.
            m_ColumnMapping = new ColumnMapping();
            m_ColumnMapping.Load();
        }


        /// <summary>
        /// Root element named projects; WriteItem appends one project per successful row.
        /// </summary>
        protected override void CreateRoot()
        {
            m_XMLData = new XDocument(new XElement("projects"));
        }

        protected override void WriteHeader()
        {
            // Only validates the header; nothing is written to the XML for it.
            m_ColumnMapping.AssertStructure(m_Headers);
        }

        protected override void WriteItem()
        {
            // A null row means nothing is pending. It is set back to null after a successful write
            // so the same row is not written twice.
            if (m_Items != null)
            {
                try
                {
                    // create the root element of each project
                    XElement newProject = new XElement("project");
                    // id and externid both take the project ID, and planstage_code and
                    // planstage_name both take the stage column.
                    newProject.Add(
                        CreateAttribute("id", Column.ProjectId),
                        CreateAttribute("externid", Column.ProjectId),
                        CreateAttribute("title", Column.Name),
                        CreateAttribute("postcode", Column.SitePostalCode),
                        CreateAttribute("town", Column.SiteCity),
                        CreateAttribute("district_name", Column.SiteDistrict),
                        // Planstage
                        CreateAttribute("planstage_code", Column.ProjectStage),
                        CreateAttribute("planstage_name", Column.ProjectStage),
                        CreateAttribute("street", Column.SitePostalAddress), // combined address information
                        CreateAttribute("startdescr", Column.Remarks), 
                        CreateAttribute("wo_ext_project_startdate", Column.ProjectStartDate), 
                        CreateAttribute("startdate", Column.ConstructionStartDate), 
                        CreateAttribute("wo_ext_project_alloweddate", Column.ConstructionAllowedDate), 
                        CreateAttribute("valuedescr", Column.ValueDescription), 
                        CreateAttribute("structures", Column.NumberOfBuildings), 
                        CreateAttribute("apartments", Column.NumberOfAppartments), 
                        CreateAttribute("storeys", Column.NumberOfStoreys), 
                        CreateAttribute("sitearea", Column.SurfaceM2), 
                        CreateAttribute("volume", Column.VolumeM3), 
                        CreateAttribute("wo_ext_parcel_numbers", Column.ParcelNumbers) 
                        );

                    // The text element is added only when the description column is non-empty.
                    string description = GetColumnValue(Column.Description);
                    if (!string.IsNullOrEmpty(description))
                    {
                        newProject.Add(new XElement("projecttext", new XAttribute("content", description)));
                    }

                    // Type codes go in without a prefix, while kind codes get "ProjectKind.", so a
                    // kind and a type that share a code stay separate categories.
                    for (int i = 0; i < ProjectTypeNameColumns.Length; i++)
                    {
                        AddProjectCategory(newProject, ProjectTypeCodeColumns[i], ProjectTypeNameColumns[i], null);
                    }

                    for (int i = 0; i < ProjectKindNameColumns.Length; i++)
                    {
                        AddProjectCategory(newProject, ProjectKindCodeColumns[i], ProjectKindNameColumns[i], "ProjectKind.");
                    }

                    // The same column serves as both code and name.
                    AddProjectCategory(newProject, Column.PropertyOrRent, Column.PropertyOrRent, null);

                    // Add the project details
                    AddProjectDetail(newProject, Column.HeatingType, "Heizungsart:");
                    AddProjectDetail(newProject, Column.Facade, "Fassade:");
                    AddProjectDetail(newProject, Column.RoofType, "Dachtyp:");
                    AddProjectDetail(newProject, Column.ConstructionType, "Konstruktion:");

                    // Each role type owns two consecutive 23-column company blocks. Example: i = 1
                    // and k = 1 give offset 46 + 23 = 69, so the company ID is read from column 45
                    // + 69 = 114 and the role ID is 3.
                    for (int i = 0; i < AddressRoleTypes.Length; i++)
                    {
                        for (int k = 0; k < 2; k++)
                        {
                            int _2ndColumn = i * (2 * 23) + k * 23;

                            string architectId = GetColumnValue(Column.ArchitectId01, _2ndColumn);
                            // A company block with an empty ID is skipped together with its two
                            // contacts.
                            if (!string.IsNullOrEmpty(architectId))
                            {
                                // Role IDs run 0 to 17 and link the companyrole element to the
                                // contactrole elements added by AddContact.
                                int companyRoleId = (i * 2) + k;

                                newProject.Add(
                                    new XElement("companyrole",
                                        new XAttribute("roletype_code", AddressRoleTypes[i]),
                                        new XAttribute("roletype_name", AddressRoleTypes[i]),
                                        new XAttribute("id", companyRoleId),
                                        new XElement("company",
                                            CreateAttribute("id", Column.ArchitectId01, _2ndColumn),
                                            CreateAttribute("name1", Column.ArchitectName01, _2ndColumn),
                                            CreateAttribute("street", Column.ArchitectPostalAddress01, _2ndColumn),
                                            CreateAttribute("postcode", Column.ArchitectPostalCode01, _2ndColumn),
                                            CreateAttribute("town", Column.ArchitectCity01, _2ndColumn),
                                            CreateAttribute("country_code", Column.ArchitectCountry01, _2ndColumn),
                                            CreateAttribute("phone", Column.ArchitectPhone01, _2ndColumn),
                                            CreateAttribute("fax", Column.ArchitectFax01, _2ndColumn),
                                            CreateAttribute("email", Column.ArchitectEmail01, _2ndColumn),
                                            CreateAttribute("website", Column.ArchitectWebSite01, _2ndColumn)
                                        )
                                    )
                                );

                                // Each company block holds two contacts; AddContact drops any
                                // contact whose last name is blank.
                                string salutation, firstName, lastName, title, function;
                                salutation = GetColumnValue(Column.Architect01ContactSalutation01, _2ndColumn);
                                firstName = GetColumnValue(Column.Architect01ContactFirstName01, _2ndColumn);
                                lastName = GetColumnValue(Column.Architect01ContactLastName01, _2ndColumn);
                                title = GetColumnValue(Column.Architect01ContactTitle01, _2ndColumn);
                                function = GetColumnValue(Column.Architect01ContactFunction01, _2ndColumn);
                                AddContact(newProject,
                                    architectId,
                                    companyRoleId.ToString(),
                                    lastName,
                                    firstName,
                                    salutation,
                                    title,
                                    function);

                                salutation = GetColumnValue(Column.Architect01ContactSalutation02, _2ndColumn);
                                firstName = GetColumnValue(Column.Architect01ContactFirstName02, _2ndColumn);
                                lastName = GetColumnValue(Column.Architect01ContactLastName02, _2ndColumn);
                                title = GetColumnValue(Column.Architect01ContactTitle02, _2ndColumn);
                                function = GetColumnValue(Column.Architect01ContactFunction02, _2ndColumn);
                                AddContact(newProject,
                                    architectId,
                                    companyRoleId.ToString(),
                                    lastName,
                                    firstName,
                                    salutation,
                                    title,
                                    function);
                            }
                        }
                    }

                    // Because the project is appended last, a row that throws midway leaves no
                    // partial project in the document.
                    m_XMLData.Root.Add(newProject);

                    m_Items = null;
                    ++m_RecordCount;
                }
                catch (Exception ex)
                {
                    // On failure m_Items stays set and m_RecordCount is not increased.
                    _OnError(m_Items, ex.Message);
                }
            }
        }

        private string GetColumnValue(Column column)
        {
            return GetColumnValue(column, 0);
        }

        /// <summary>
        /// The offset is added to the enum index, which lets the architect columns address any
        /// company block.
        /// </summary>
        private string GetColumnValue(Column column, int offset)
        {
            return m_ColumnMapping.GetValue(m_Items, column, offset);
        }

        private XAttribute CreateAttribute(string name, Column column)
        {
            return CreateAttribute(name, column, 0);
        }

        /// <summary>
        /// Attributes are added even when their column value is empty.
        /// </summary>
        private XAttribute CreateAttribute(string name, Column column, int offset)
        {
            return new XAttribute(name, GetColumnValue(column, offset));
        }


        /// <summary>
        /// Adds a projectcategory only when the code column is non-empty and the prefixed code is
        /// not already present, compared case-sensitively with string.Compare. For example, type
        /// code "12" in two type slots yields one category.
        /// </summary>
        private void AddProjectCategory(XElement project, Column codeColumn, Column nameColumn, string codePrefix)
        {
            var code = GetColumnValue(codeColumn);
            if (!string.IsNullOrEmpty(code))
            {
                if (!string.IsNullOrEmpty(codePrefix))
                {
                    code = codePrefix + code;
                }

                // Avoid adding the same value twice
                if (!project.Elements("projectcategory").Any(x => string.Compare(code, x.Attribute("category_code").Value) == 0))
                {
                    project.Add(
                        new XElement("projectcategory",
                        new XAttribute("category_code", code),
                        new XAttribute("category_name", GetColumnValue(nameColumn))
                        ));
                }
            }
        }

        /// <summary>
        /// Code and name are both the label followed by the value, for example "Fassade:" plus the
        /// facade column; an empty value adds nothing.
        /// </summary>
        private void AddProjectDetail(XElement project, Column column, string identifierPrefix)
        {
            string detail = GetColumnValue(column);
            if (!string.IsNullOrEmpty(detail))
            {
                project.Add(
                    new XElement("projectdetail",
                    new XAttribute("detailtype_code", identifierPrefix + detail),
                    new XAttribute("detailtype_name", identifierPrefix + detail)
                    ));
            }
        }

        /// <summary>
        /// Builds a contactrole linked to its company by address ID and role ID, with a contact
        /// whose ID is derived from both the address ID and the last name.
        /// </summary>
        private void AddContact(XElement project, string addressId, string companyRoleId, string lastname, string firstname,
                string salutation, string title, string function)
        {
            if (!String.IsNullOrWhiteSpace(lastname))
            {
                long id;
                // A non-numeric address ID is replaced by its hash. Example: address "1000" and
                // last name "A" give 1000 × 16 + 778 = 16778.
                if (!long.TryParse(addressId, out id))
                {
                    id = HashString(addressId);
                }

                // The id is shifted left by 4 and the hash of the last name is added.
                id = (id << 4) + HashString(lastname);

                project.Add(
                    new XElement("contactrole",
                    new XAttribute("company_id", addressId),
                    new XAttribute("companyrole_id", companyRoleId),
                    new XElement("contact",
                    new XAttribute("id", id.ToString()),
                    new XAttribute("salutation_name", salutation),
                    new XAttribute("firstname", firstname),
                    new XAttribute("lastname", lastname),
                    new XAttribute("wo_ext_title", title),
                    new XAttribute("wo_ext_function", function)
                    )
                )
            );
            }
        }

        /// <summary>
        /// Polynomial string hash that starts at 23 and multiplies by 31 for each character; null
        /// or empty text gives 0. Example: "A" gives 23 × 31 + 65 = 778, and "AB" gives 778 × 31 +
        /// 66 = 24184.
        /// </summary>
        private int HashString(string text)
        {
            if (String.IsNullOrEmpty(text))
            {
                return 0;
            }

            int hash = 23;
            foreach (char c in text)
            {
                hash = hash * 31 + c;
            }

            return hash;
        }

        #region ColumnMapping

        /// <summary>
        /// Holds the expected header name for each column index, loaded from the embedded structure
        /// resource, and reads row values by index.
        /// </summary>
        private class ColumnMapping
        {
            private Dictionary<int, string> m_Columns;

            public void Load()
            {
                try
                {
                    m_Columns = new Dictionary<int, string>();
                    // Each child of the resource root must have Index and Olmero elements. A
                    // duplicate index throws from Dictionary.Add, and any failure is rethrown
                    // carrying only the original message.
                    using (StreamReader sr = new StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("Nortavex.Connectivity.DataImport.Conversions.OlmeroCSVFileStructure.xml")))
                    {
                        XDocument d = XDocument.Load(sr);
                        foreach (XElement col in d.Root.Elements())
                        {
                            m_Columns.Add(int.Parse(col.Element("Index").Value), col.Element("Olmero").Value);
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception(string.Format("Failed to load OLMERO structure from asssembly resources: {0}", ex.Message));
                }
            }

            public void AssertStructure(string[] headers)
            {
                // Indices are expected to run from 0 to count − 1. Header names are compared
                // ignoring case, and the first mismatch throws with its position.
                if (headers.Length != m_Columns.Count)
                {
                    throw new InvalidOperationException(string.Format("Wrong column structure in the OLEMRO input file. Expecting [{0}] columns, actual [{1}]", m_Columns.Count, headers.Length));
                }

                for (int i = 0; i < headers.Length; ++i)
                {
                    if (string.Compare(headers[i], m_Columns[i], true) != 0)
                    {
                        throw new InvalidOperationException(string.Format("Wrong column structure in the OLEMRO input file. Column [{0}] should be [{1}], actual [{2}]", i, m_Columns[i], headers[i]));
                    }
                }
            }

            public string GetValue(string[] values, Column column)
            {
                return GetValue(values, column, 0);
            }

            public string GetValue(string[] values, Column column, int offset)
            {
                // A row shorter than the index throws IndexOutOfRangeException, which WriteItem
                // catches and reports.
                return values[ (int)column +  offset];
            }
        }
        #endregion ColumnMapping
    }
}
