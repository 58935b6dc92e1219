/*
 * Turns each row of a CSV input into a project element inside an XML document whose root is
 * "projects". The constructor loads a column layout (column index to expected header text) from an
 * embedded resource. WriteHeader checks the file's headers against that layout, and WriteItem
 * reads the pending row m_Items by the fixed positions in the Column enum. WriteItem builds the
 * project element with its attributes, categories, details, company roles and contacts, then
 * appends it to the root that CreateRoot creates. Six repeated architect blocks of 23 columns are
 * reached through one set of enum values plus an offset.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;



namespace Nortavex.Connectivity.DataImport {

    public class ConstructionProjectOlmeroNewCsvConversion : CSVConversion {

        //
        //	members
        //

        private ColumnMapping m_ColumnMapping;
        /// <summary>
        /// Three role codes, each with two architect blocks: the block number is this array's index
        /// times two plus the architect index (0 to 5). Each code is written as both roletype_code
        /// and roletype_name.
        /// </summary>
        private readonly string[] AddressRoleTypes = new string[]{ "2020", "1010", "1020" };



        //
        //	initializing instance
        //
        public ConstructionProjectOlmeroNewCsvConversion( DataImportConfig config )
            : base( config ) {

            // The layout must be loaded here, before WriteHeader calls AssertStructure. Load wraps
            // any failure, such as a missing resource or a duplicate index, in a plain Exception,
            // so construction fails.
            m_ColumnMapping = new ColumnMapping();
            m_ColumnMapping.Load();
            }



        //
        // create Root
        //
        protected override void CreateRoot() {
            m_XMLData = new XDocument( new XElement( "projects" ) );
            }



        //
        //	write header
        //	check structure of the input file
        //

        protected override void WriteHeader() {

            // Throws InvalidOperationException when the header count or any header text differs
            // from the layout, with text compared case-insensitively. After this check, the enum
            // positions can be trusted to point at the intended columns.
            m_ColumnMapping.AssertStructure( this.m_Headers );

            }



        //
        //	write item
        //

        protected override void WriteItem() {
            // A null m_Items means there is no row to convert; a successful conversion sets it
            // back to null.
            if( this.m_Items != null ) {
                // Any failure while building the element, including an index past the end of a
                // short row, goes to the catch. The partly built project is then not added to the
                // document.
                try {

                    //
                    // project
                    //
                    XElement project = new XElement( "project",
                        CreateAttribute( "id", Column.ProjectId ), 
                        CreateAttribute( "externid", Column.ProjectId ), 
                        CreateAttribute( "title", Column.Name ),
                        CreateAttribute( "postcode", Column.SitePostalCode ),
                        CreateAttribute( "town", Column.SiteCity ),
                        CreateAttribute( "district_name", Column.SiteDistrict ),
                        CreateAttribute( "planstage_code", Column.ProjectStage ),
                        CreateAttribute( "planstage_name", Column.ProjectStage ),
                        CreateAttribute( "street", Column.SitePostalAddress ),
                        CreateAttribute( "startdescr", Column.Remarks ),
                        CreateAttribute( "wo_ext_project_startdate", Column.ProjectStartDate ),
                        CreateAttribute( "startdate", Column.ConstructionStartDate ),
                        CreateAttribute( "wo_ext_project_alloweddate", Column.ConstructionAllowedDate ),
                        CreateAttribute( "valuedescr", Column.ValueDescription ),
                        CreateAttribute( "structures", Column.NumberOfBuildings ),
                        CreateAttribute( "apartments", Column.NumberOfAppartments ),
                        CreateAttribute( "storeys", Column.NumberOfStoreys ),
                        CreateAttribute( "sitearea", Column.SurfaceM2 ),
                        CreateAttribute( "volume", Column.VolumeM3 ),
                        CreateAttribute( "wo_ext_parcel_numbers", Column.ParcelNumbers )
                        );

                    //
                    // description
                    //

                    string description = GetColumnValue( Column.Description );
                    // The projecttext element is written only for a non-empty description, whereas
                    // the attributes above are written even when their column is empty.
                    if( !string.IsNullOrEmpty( description ) ) {
                        project.Add(
                            new XElement( "projecttext",
                                new XAttribute( "content", description )
                                )
                            );
                        }

                    //
                    // project types and kinds
                    //

                    for( int index = 0; index < ProjectTypeNameColumns.Length ; index++ ) {
                        // Type codes carry no prefix; kind codes get "ProjectKind.". Because of
                        // this, a kind code such as "12" is stored as "ProjectKind.12" and is not
                        // discarded as a duplicate of a type code "12".
                        AddProjectCategory( project, ProjectTypeCodeColumns[index], ProjectTypeNameColumns[index], null );
                        }

                    for( int index = 0; index < ProjectKindNameColumns.Length; index++ ) {
                        AddProjectCategory( project, ProjectKindCodeColumns[index], ProjectKindNameColumns[index], "ProjectKind." );
                        }

                    // The same column supplies both the category code and its name.
                    AddProjectCategory( project, Column.PropertyOrRent, Column.PropertyOrRent, null );

                    //
                    // project details
                    //
                    AddProjectDetail( project, Column.HeatingType, "Heizungsart:" );
                    // The German label is glued in front of the value to form both code and name,
                    // so a facade value "X" becomes "Fassade:X".
                    AddProjectDetail( project, Column.Facade, "Fassade:" );
                    AddProjectDetail( project, Column.RoofType, "Dachtyp:" );
                    AddProjectDetail( project, Column.ConstructionType, "Konstruktion:" );

                    //
                    // architects
                    //
                    for( int roleTypeIndex = 0; roleTypeIndex < AddressRoleTypes.Length; roleTypeIndex++ ) {
                        // Each role type has two architect blocks, giving six blocks in all.
                        for( int architectIndex = 0; architectIndex < 2; architectIndex++ ) {

                            // Each block spans 23 columns. For role index 1 and architect index 0
                            // the offset is (2+0)*23 = 46, so ArchitectId01 (45) reads column 91.
                            // The last block uses offset 5*23 = 115, which puts its final contact
                            // column at 67+115 = 182, just before ConstructionStartDate at 184.
                            int columnOffset = (( roleTypeIndex * 2 ) + architectIndex) * 23;
                            string architectId = GetColumnValue( Column.ArchitectId01, columnOffset );

                            // A block with an empty id is skipped completely: no company role is
                            // written and none of its contacts are added.
                            if( !string.IsNullOrEmpty( architectId ) ) {

                                // The number 0 to 5 is written on the companyrole and passed to
                                // AddContact as companyrole_id, which links each contact to its
                                // company role.
                                int id = ( roleTypeIndex * 2 ) + architectIndex;

                                project.Add( new XElement( "companyrole",
                                    new XAttribute( "roletype_code", AddressRoleTypes[roleTypeIndex] ),
                                    new XAttribute( "roletype_name", AddressRoleTypes[roleTypeIndex] ),
                                    new XAttribute( "id", id ),
                                    new XElement( "company",
                                        CreateAttribute( "id", Column.ArchitectId01, columnOffset ),
                                        CreateAttribute( "name1", Column.ArchitectName01, columnOffset ),
                                        CreateAttribute( "street", Column.ArchitectPostalAddress01, columnOffset ),
                                        CreateAttribute( "postcode", Column.ArchitectPostalCode01, columnOffset ),
                                        CreateAttribute( "town", Column.ArchitectCity01, columnOffset ),
                                        CreateAttribute( "country_code", Column.ArchitectCountry01, columnOffset ),
                                        CreateAttribute( "phone", Column.ArchitectPhone01, columnOffset ),
                                        CreateAttribute( "fax", Column.ArchitectFax01, columnOffset ),
                                        CreateAttribute( "email", Column.ArchitectEmail01, columnOffset ),
                                        CreateAttribute( "website", Column.ArchitectWebSite01, columnOffset )
                                        )
                                    ) );

                                // Add first contact
                                string salutation = GetColumnValue( Column.Architect01ContactSalutation01, columnOffset );
                                string firstname = GetColumnValue( Column.Architect01ContactFirstName01, columnOffset );
                                string lastname = GetColumnValue( Column.Architect01ContactLastName01, columnOffset );
                                string title = GetColumnValue( Column.Architect01ContactTitle01, columnOffset );
                                string function = GetColumnValue( Column.Architect01ContactFunction01, columnOffset );

                                // AddContact writes nothing when the last name is blank, so a
                                // block can yield zero, one or two contacts.
                                AddContact( project, architectId, id.ToString(), lastname, firstname, salutation, title, function );


                                // Add second contact
                                salutation = GetColumnValue( Column.Architect01ContactSalutation02, columnOffset );
                                firstname = GetColumnValue( Column.Architect01ContactFirstName02, columnOffset );
                                lastname = GetColumnValue( Column.Architect01ContactLastName02, columnOffset );
                                title = GetColumnValue( Column.Architect01ContactTitle02, columnOffset );
                                function = GetColumnValue( Column.Architect01ContactFunction02, columnOffset );

                                AddContact( project, architectId, id.ToString(), lastname, firstname, salutation, title, function );

                                }
                            }
                        }



                    // The project is added only after every part of it was built without an
                    // exception.
                    m_XMLData.Root.Add( project );

                    // Clearing the row marks it as consumed, and only successful rows are counted.
                    // On an exception neither step runs, so m_Items keeps the failed row.
                    this.m_Items = null;
                    this.m_RecordCount++;

                    }
                catch( Exception ex ) {
                    // Only the exception message is passed on, together with the row that failed.
                    this._OnError( this.m_Items, ex.Message );
                    }
                }

            }



        private string GetColumnValue( Column column ) {
            return GetColumnValue( column, 0 );
            }

        private string GetColumnValue( Column column, int offset ) {
            // The column read is the enum value plus the offset. There is no bounds check, so a
            // row shorter than that index throws, and WriteItem's catch handles it.
            return m_ColumnMapping.GetValue( m_Items, column, offset );
            }

        /// <summary>
        /// Creates the attribute even when the column value is empty; the attribute name does not
        /// depend on the data.
        /// </summary>
        private XAttribute CreateAttribute(string name, Column column) {
            return CreateAttribute( name, column, 0 );
            }

        private XAttribute CreateAttribute(string name, Column column, int offset) {
            return new XAttribute( name, GetColumnValue( column, offset ) );
            }



        //
        // add project category
        //
        private void AddProjectCategory( XElement project, Column codeColumn, Column nameColumn, string codePrefix ){

            // The code column decides everything: if it is empty, no category is added even when
            // its name column is filled.
            string code = GetColumnValue( codeColumn );

            if( !string.IsNullOrEmpty( code ) ) {
                if( !string.IsNullOrEmpty( codePrefix ) ) {
                    code = codePrefix + code;
                    }

                // Duplicates are detected by comparing the prefixed code with string.Compare,
                // which is culture-sensitive and case-sensitive. If type columns 01 and 03 both
                // hold "12", only the first one, with its name, is kept.
                if( !project.Elements( "projectcategory" ).Any( x => string.Compare( code, x.Attribute( "category_code" ).Value ) == 0 ) ) {
                    project.Add( new XElement( "projectcategory",
                        new XAttribute( "category_code", code ),
                        new XAttribute( "category_name", GetColumnValue( nameColumn ) )
                        )
                    );
                    }
                }
            }

        //
        // add project detail type
        //
        private void AddProjectDetail( XElement project, Column column, string identifierPrefix ) {

            // An empty value adds no detail element.
            string detailValue = GetColumnValue( column );

            if( !string.IsNullOrEmpty( detailValue ) ) {
                project.Add(
                    new XElement( "projectdetail",
                        new XAttribute( "detailtype_code", identifierPrefix + detailValue ),
                        new XAttribute( "detailtype_name", identifierPrefix + detailValue )
                        )
                    );
                }
            }


        /// <summary>
        /// Adds a contactrole for one contact of a company block, but only when the last name is
        /// not blank. Its contact id is derived from the company id and the last name.
        /// </summary>
        private void AddContact( XElement project, string addressId, string companyRoleId, string lastname, string firstname, string salutation, string title, string function ) {

            if( !string.IsNullOrWhiteSpace( lastname ) ) {

                // CRC32 does not work. Therefore we use another algorithm - hashing
                long hash = 0;
                // A numeric company id such as "100" is used as the number itself; any other text
                // is replaced by its HashString value.
                if( !long.TryParse( addressId, out hash ) ) {
                    hash = this.HashString( addressId );
                    }

                // Shifts the company part four bits left and adds the last-name hash, so company
                // "100" gives 1600 plus the hash of the last name. Two contacts with the same
                // company id and last name get the same id.
                hash = ( hash << 4 ) + this.HashString( lastname );

                project.Add( new XElement( "contactrole",
                        new XAttribute( "company_id", addressId ),
                        new XAttribute( "companyrole_id", companyRoleId ),
                        new XElement( "contact",
                            new XAttribute( "id", hash.ToString() ),
                            new XAttribute( "salutation_name", salutation ),
                            new XAttribute( "firstname", firstname ),
                            new XAttribute( "lastname", lastname ),
                            new XAttribute( "wo_ext_title", title ),
                            new XAttribute( "wo_ext_function", function )
                            )
                        )
                    );
                }
            }


        // as CRC32 is not working we have to find another way
        private int HashString( string text ) {
            // An empty or null text hashes to 0, so a non-numeric empty company id contributes
            // nothing.
            if( string.IsNullOrEmpty( text ) ) {
                return 0;
                }

            int hash = 23;

            foreach( char c in text ) {
                // Polynomial hash that starts at 23 with multiplier 31. For "ab" it gives 23*31+97
                // = 810, then 810*31+98 = 25208. In the default unchecked context, long text wraps
                // around and can give a negative result.
                hash = hash * 31 + c;
                }

            return hash;
            }



        /// <summary>
        /// Values are zero-based column positions in a row. The missing numbers (2, 30, 57, 63, 68
        /// to 183, 187) are columns this code does not name.
        /// </summary>
        private enum Column {
            ProjectId = 0,
            ProjectStartDate = 1,

            Name = 3,
            Remarks = 4,
            ProjectStage = 5,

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

            /// <summary>
            /// The first of the six architect blocks, covering columns 45 to 67. Later blocks are
            /// read at these same values plus a multiple of 23.
            /// </summary>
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

            ConstructionStartDate = 184,
            ParcelNumbers = 185,
            ConstructionAllowedDate = 186,
            Description = 188,
            VolumeM3 = 189,
            PropertyOrRent = 190
            }



        /// <summary>
        /// Holds the expected header text for each column index, as loaded from the embedded XML,
        /// and gives positional access to row values.
        /// </summary>
        private class ColumnMapping {
            private Dictionary<int, string> m_Columns;

            public void Load() {

                try {
                    m_Columns = new Dictionary<int, string>();
                    // Each child of the resource's root needs an Index element that parses as an
                    // int and an Olmero element holding the header text. A bad number or a
                    // duplicate index throws, and the catch below wraps it.
                    using( StreamReader streamReader = new StreamReader( Assembly.GetExecutingAssembly().GetManifestResourceStream( "Nortavex.Connectivity.DataImport.Conversions.OlmeroNewCsvFileStructure.xml" ) ) ) {
                        XElement xml = XDocument.Load( streamReader ).Root;
                        foreach( XElement elem in xml.Elements() ) {
                            m_Columns.Add( int.Parse( elem.Element( "Index" ).Value ), elem.Element( "Olmero" ).Value );
                            }
                        }
                    }

                catch( Exception ex ) {
                    // Only the inner message is kept; the original exception and its stack trace
                    // are not attached.
                    throw new Exception( string.Format( "Failed to load OLMERO structure from asssembly resources: {0}", ex.Message ) );
                    }
                }

            public void AssertStructure( string[] headers ) {

                // The count is checked first so the name loop below cannot run past the layout.
                // The loop still requires the layout's indexes to be exactly 0 to n-1, otherwise
                // the dictionary lookup throws KeyNotFoundException.
                if( headers.Length != m_Columns.Count ) {
                    throw new InvalidOperationException( string.Format( "Wrong column structure in the OLEMRO input file. Expecting [{0}] columns, actual [{1}]",
                        m_Columns.Count, headers.Length ) );
                    }

                // compare column names
                for( int i = 0; i < headers.Length; i++ ) {
                    // The true argument makes the comparison ignore case, so "ProjectId" matches
                    // "PROJECTID".
                    if( string.Compare( headers[i], m_Columns[i], true ) != 0 ) {
                        throw new InvalidOperationException( string.Format( "Wrong column structure in the OLEMRO input file. Column [{0}] should be [{1}], actual [{2}]",
                            i, m_Columns[i], headers[i] ) );
                        }
                    }
                }

            public string GetValue( string[] values, Column column ) {
                return GetValue( values, column, 0 );
            }

            public string GetValue( string[] values, Column column, int offset ) {
                // The row is indexed directly with no range check; callers rely on AssertStructure
                // having confirmed the column count.
                return values[( int )column + offset];
            }
            }



        /// <summary>
        /// The name and code arrays for types, and the two for kinds, are parallel: index i pairs
        /// the name and code columns with the same number. The loops take their length from the
        /// name array, so each code array must be at least as long.
        /// </summary>
        private static readonly Column[] ProjectTypeNameColumns = {
            Column.ProjectTypeName01,
            Column.ProjectTypeName02,
            Column.ProjectTypeName03,
            Column.ProjectTypeName04,
            Column.ProjectTypeName05,
            Column.ProjectTypeName06
            };


        private static readonly Column[] ProjectTypeCodeColumns = {
            Column.ProjectTypeCode01,
            Column.ProjectTypeCode02,
            Column.ProjectTypeCode03,
            Column.ProjectTypeCode04,
            Column.ProjectTypeCode05,
            Column.ProjectTypeCode06
            };


        private static readonly Column[] ProjectKindNameColumns = {
            Column.ProjectKindName01,
            Column.ProjectKindName02,
            Column.ProjectKindName03,
            Column.ProjectKindName04,
            Column.ProjectKindName05,
            Column.ProjectKindName06
            };


        private static readonly Column[] ProjectKindCodeColumns = {
            Column.ProjectKindCode01,
            Column.ProjectKindCode02,
            Column.ProjectKindCode03,
            Column.ProjectKindCode04,
            Column.ProjectKindCode05,
            Column.ProjectKindCode06
            };
        }
    }
