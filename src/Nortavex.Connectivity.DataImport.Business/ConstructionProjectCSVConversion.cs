namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Xml.Linq;
    using Nortavex.BW2Client.Extensions;
	
    public class ConstructionProjectCSVConversion : CSVConversion
    {
        public ConstructionProjectCSVConversion(DataImportConfig config)
            : base(config)
        {
        }

        public override void SetInputData(object data) 
        {
            base.SetInputData(data);
        }

        protected override void AddSpecificConfigurationSettings(XElement conversionElement)
        {
            base.AddSpecificConfigurationSettings(conversionElement);
        }

        protected override void CreateRoot()
        {
            // Every project is appended under this single projects root.
            m_XMLData = new XDocument(
                new XElement("projects"));
        }

        protected override void WriteHeader()
        {
        }

        protected override void WriteItem()
        {
            // A null m_Items means there is no pending row, and the call does nothing.
            if (m_Items != null)
            {
                try
                {
                    XElement project = new XElement("project");

                    //mapping index items
                    //mandatory field m_Items[0] - project number - id + externid
                    //mandatory field m_Items[62] - remark
                    //mandatory field m_Items[63] - district code
                    //mandatory field m_Items[64] - district name
                    //mandatory field m_Items[66] - title
                    //mandatory field m_Items[67] - planstage code
                    //mandatory field m_Items[68] - projecttype code
                    //mandatory field m_Items[69] - start date
                    //mandatory field m_Items[70] - end date
                    //mandatory field m_Items[71] - planning permission date
                    //mandatory field m_Items[72] - permission for construction
                    //mandatory field m_Items[73] - price from
                    //mandatory field m_Items[74] - price to
                    //mandatory field m_Items[75] - structures
                    //mandatory field m_Items[76] - apartments
                    //mandatory field m_Items[77] - basement floors
                    //mandatory field m_Items[78] - attic floors
                    //mandatory field m_Items[79] - parking spaces
                    //mandatory field m_Items[80] - base area
                    //missing field m_Items[81] - floorarea
                    //mandatory field m_Items[82] - site area
                    //mandatory field m_Items[83] - volume
                    //m_Items[85] - category code 1
                    //m_Items[86] - category name 1
                    //m_Items[87] - category code 2
                    //m_Items[88] - category name 2
                    //m_Items[89] - category code 3
                    //m_Items[90] - category name 3
                    //m_Items[91] - category code 4
                    //m_Items[92] - category name 4
                    //m_Items[93] - category code 5
                    //m_Items[94] - category name 5
                    //m_Items[95] - category code 6
                    //m_Items[96] - category name 6
                    //m_Items[97] - category code 7
                    //m_Items[98] - category name 7
                    //m_Items[99] - category code 8
                    //m_Items[100] - category name 8
                    //m_Items[101] - category code 9
                    //m_Items[102] - category name 9
                    //m_Items[103] - category code 10
                    //m_Items[104] - category name 10
                    //m_Items[105] - detail type 1
                    //m_Items[106] - detail name 1
                    //m_Items[107] - detail type 2
                    //m_Items[108] - detail name 2
                    //m_Items[109] - detail type 3
                    //m_Items[110] - detail name 3
                    //m_Items[111] - detail type 4
                    //m_Items[112] - detail name 4
                    //m_Items[113] - detail type 5
                    //m_Items[114] - detail name 5
                    //m_Items[115] - detail type 6
                    //m_Items[116] - detail name 6
                    //m_Items[117] - detail type 7
                    //m_Items[118] - detail name 7
                    //m_Items[119] - detail type 8
                    //m_Items[120] - detail name 8
                    //m_Items[121] - detail type 9
                    //m_Items[122] - detail name 9
                    //m_Items[123] - detail type 10
                    //m_Items[124] - detail name 10
                    //mandatory field m_Items[57] - valuedescr - ROLLE
                    //m_Items[58] - street
                    //m_Items[59] - postcode
                    //m_Items[60] - town
                    //m_Items[61] - countrycode
                    
                    //developer 1
                    //mandatory field m_Items[1] - developer id in BW2 - or -1
                    //mandatory field m_Items[2] - salutation name - ANREDE
                    //m_Items[3] - lettertext
                    //mandatory field m_Items[4] - name1 - NAME
                    //m_Items[5] - name2, name3
                    //m_Items[6] - street
                    //m_Items[7] - pobox
                    //m_Items[8] - postcode
                    //m_Items[9] - town
                    //m_Items[10] - language_id
                    //m_Items[11] - province_name
                    //m_Items[12] - phone
                    //m_Items[13] - fax
                    //m_Items[14] - mobilephone
                    //m_Items[15] - email
                    //m_Items[16] - website
                    //m_Items[17] - kontaktperson 1

                    //developer 2
                    //mandatory field m_Items[20] - developer id in BW2 - or -1
                    //mandatory field m_Items[21] - salutation name - ANREDE
                    //m_Items[22] - lettertext
                    //mandatory field m_Items[23] - name1 - NAME
                    //m_Items[24] - name2, name3
                    //m_Items[25] - street
                    //m_Items[26] - pobox
                    //m_Items[27] - postcode
                    //m_Items[28] - town
                    //m_Items[29] - language_id
                    //m_Items[30] - province_name
                    //m_Items[31] - phone
                    //m_Items[32] - fax
                    //m_Items[33] - mobilephone
                    //m_Items[34] - email
                    //m_Items[35] - website
                    //m_Items[36] - kontaktperson 1

                    //developer 3
                    //mandatory field m_Items[39] - developer id in BW2 - or -1
                    //mandatory field m_Items[40] - salutation name - ANREDE
                    //m_Items[41] - lettertext
                    //mandatory field m_Items[42] - name1 - NAME
                    //m_Items[43] - name2, name3
                    //m_Items[44] - street
                    //m_Items[45] - pobox
                    //m_Items[46] - postcode
                    //m_Items[47] - town
                    //m_Items[48] - language_id
                    //m_Items[49] - province_name
                    //m_Items[50] - phone
                    //m_Items[51] - fax
                    //m_Items[52] - mobilephone
                    //m_Items[53] - email
                    //m_Items[54] - website
                    //m_Items[55] - kontaktperson 1

                    //project
                    project.Add(new XAttribute("id", m_Items[0]));
                    // The project number is used for both the id and the externid.
                    project.Add(new XAttribute("externid", m_Items[0]));
                    project.Add(new XAttribute("street", m_Items[58]));
                    project.Add(new XAttribute("postcode", m_Items[59]));
                    project.Add(new XAttribute("town", m_Items[60]));
                    project.Add(new XAttribute("district_code", m_Items[63]));
                    project.Add(new XAttribute("district_name", m_Items[64]));
                    project.Add(new XAttribute("title", m_Items[66]));
                    project.Add(new XAttribute("planstage_code", m_Items[67]));
                    // The permission date comes from column 72 and the planning permission date
                    // from column 71, the reverse of their order in the feed.
                    project.Add(new XAttribute("wo_ext_project_alloweddate", m_Items[72]));
                    project.Add(new XAttribute("wo_ext_project_planningpermissiondate", m_Items[71]));
                    project.Add(new XAttribute("projecttype_code", m_Items[68]));
                    project.Add(new XAttribute("startdate", m_Items[69]));
                    project.Add(new XAttribute("enddate", m_Items[70]));
                    // value is always written empty, and the costs go to wo_ext_cost_from and
                    // wo_ext_cost_to instead.
                    project.Add(new XAttribute("value", String.Empty));
                    project.Add(new XAttribute("wo_ext_cost_from", GetCostValue(m_Items[73])));
                    project.Add(new XAttribute("wo_ext_cost_to", GetCostValue(m_Items[74])));
                    project.Add(new XAttribute("structures", m_Items[75]));
                    project.Add(new XAttribute("apartments", m_Items[76]));
                    // storeys takes column 78 and storeysbellow (as the gateway reads it) takes column 77.
                    project.Add(new XAttribute("storeys", m_Items[78]));
                    project.Add(new XAttribute("storeysbellow", m_Items[77]));
                    project.Add(new XAttribute("parkingspaces", m_Items[79]));
                    project.Add(new XAttribute("sitearea", m_Items[82]));
                    project.Add(new XAttribute("volume", m_Items[83]));
                    // Column 81 is listed above as missing from the feed, but it is still copied
                    // as floorarea.
                    project.Add(new XAttribute("floorarea", m_Items[81]));
                    project.Add(new XAttribute("basearea", m_Items[80]));
                    project.Add(new XAttribute("valuedescr", m_Items[57]));
					
                    //projecttext
					int startindex = 155;
					// Project texts are read from columns 155 to 174, so a row needs at least 175
					// columns. A shorter row throws here and is reported through _OnError instead
					// of being added.
					for (int i=0; i<20; i++) {
						if(!String.IsNullOrEmpty(m_Items[startindex+i]))
							project.Add(new XElement("projecttext", new XAttribute("content",m_Items[startindex+i])));
					}
					
                    //project categories
                    startindex = 85;
					// Category columns come in code/name pairs from 85 to 104, so i steps by 2. A
					// pair is written only when its code is filled. The name is copied even when
					// it is empty.
					for (int i=0;i<20;i=i+2) {
						if(!String.IsNullOrEmpty(m_Items[startindex+i])) {
							project.Add(new XElement("projectcategory",
								new XAttribute("category_code", m_Items[startindex+i]),
								new XAttribute("category_name", m_Items[startindex+i+1])
							));
						}
					}
					
					//project details
                    startindex = 105;
					// Detail columns pair a type code with a name, from 105 to 124. Pairs with an
					// empty type code are skipped.
					for (int i=0;i<20;i=i+2) {
						if(!String.IsNullOrEmpty(m_Items[startindex+i])) {
							project.Add(new XElement("projectdetail",
								new XAttribute("detailtype_code", m_Items[startindex+i]),
								new XAttribute("detailtype_name", m_Items[startindex+i+1])
							));
						}
					}

					//developers
					startindex=1;
					// These are the first column of each developer block. Each block holds 16
					// fields at offsets 0 to 15, plus the contact person at offset 16, and the
					// blocks sit 19 columns apart.
					int[] devstart = {1,20,39};
					// The role codes are fixed per slot: developer 1 always gets 1010, developer 2
					// gets 2020 and developer 3 gets 4040. The code is used as the role name too.
					string[] roletype = {"1010","2020","4040"};
					for(int para=0;para<3;para++) {
						string compid = m_Items[devstart[para]];
						// A slot whose company id is empty or "0" gets no companyrole. A value of
						// "-1" still produces one.
						if (compid != "" && compid != "0") {
							project.Add(new XElement("companyrole",
								new XAttribute("roletype_code", roletype[para]),
								new XAttribute("roletype_name", roletype[para]),
								new XAttribute("id", para),
								new XElement("company",
									new XAttribute("id", compid),
									new XAttribute("salutation_name", m_Items[devstart[para]+1]),
									new XAttribute("salutation_lettertext", m_Items[devstart[para]+2]),
									new XAttribute("name1", (String.IsNullOrEmpty(m_Items[devstart[para]+4])?String.Empty:m_Items[devstart[para]+4]+" ")+m_Items[devstart[para]+3]),
									new XAttribute("street", m_Items[devstart[para]+5]),
									new XAttribute("pobox", m_Items[devstart[para]+6]),
									new XAttribute("postcode", m_Items[devstart[para]+7]),
									new XAttribute("town", m_Items[devstart[para]+8]),
									new XAttribute("language_id", m_Items[devstart[para]+9]),
									new XAttribute("province_name", m_Items[devstart[para]+10]),
									new XAttribute("phone", m_Items[devstart[para]+11]),
									new XAttribute("fax", m_Items[devstart[para]+12]),
									new XAttribute("mobilephone", m_Items[devstart[para]+13]),
									new XAttribute("email", m_Items[devstart[para]+14]),
									new XAttribute("website", m_Items[devstart[para]+15])
								)
							));
						}
					}
					
					//add kontaktpersonen
					
					String anrede="";
					String lastname="";
					for (int para=0;para<3;para++) {
						// A contact is written for any developer slot whose contact text is not
						// blank. This check does not look at whether the companyrole for that slot
						// was written above.
						if (!String.IsNullOrWhiteSpace(m_Items[devstart[para]+16])) {
							// A null separator array splits on any whitespace, and
							// RemoveEmptyEntries drops runs of blanks. So "Herr  Max Muster" gives
							// three words.
							string[] KName = m_Items[devstart[para]+16].Split((char[]) null,StringSplitOptions.RemoveEmptyEntries);
							if (KName != null && KName.Length > 0) {
								// With two or more words, the first word becomes the salutation
								// and the rest, joined by single spaces, become the last name.
								// With a single word, only lastname is assigned here, and anrede
								// keeps its current value.
								if (KName.Length > 1) {
									lastname = string.Join(" ", KName, 1, KName.Length - 1);
									anrede = KName[0];
								}
								else {
									lastname = KName[0];
								}
								
								Int64 contactId;
								// A numeric company id is used as the contact id's base as it
								// stands. Any other text is replaced by its HashString value.
								if (!Int64.TryParse(m_Items[devstart[para]], out contactId))
								{
									contactId = HashString(m_Items[devstart[para]]);
								}
								
								// The company id is shifted left by 4 and the name hash is added.
								contactId = (contactId << 4) + HashString(lastname);
								
								project.Add(new XElement("contactrole",
									new XAttribute("company_id", m_Items[devstart[para]]),
									new XAttribute("companyrole_id", para),
									new XElement("contact",
										new XAttribute("id", contactId.ToString()),
										new XAttribute("salutation_name", anrede),
										new XAttribute("lastname", lastname),
										new XAttribute("language_id", m_Items[devstart[para]+9])
									)
								));
							}
						}
					}
					
                    // Now add the row to the XML document
                    m_XMLData.Root.Add(project);
                    // Clearing m_Items marks the row as consumed, so a repeated call writes
                    // nothing until a new row is set. On failure m_Items is kept and handed to
                    // _OnError, and the row is not counted.
                    m_Items = null;
                    m_RecordCount++;
                }
                catch (Exception risen)
                {
                    _OnError(m_Items, risen.Message);
                }
            }
        }
		
        /// <summary>
        /// Costs arrive in millions and are written out in units. For example, "2.5" becomes
        /// "2500000.0", because decimal keeps the scale of its input. Parsing and output are both
        /// invariant.
        /// </summary>
        private String GetCostValue(String cost) {
            String ret = "";
            try {
				if (String.IsNullOrEmpty(cost)) {
					ret="";
				}
				else {
					Decimal value=Decimal.Parse(cost, NumberStyles.Number, CultureInfo.InvariantCulture);
					value*=1000000;
					ret=value.ToString(NumberFormatInfo.InvariantInfo);
				}
			}
			catch (Exception ex) {
				// A cost that fails to parse is reported and written as an empty attribute. The
				// rest of the project is still written.
				_OnError(cost, String.Format("Value {0} has incorrect format: {1}", cost, ex.Message));
				ret="";
			}
			
			return ret;
		}
		
		/// <summary>
		/// This is a deterministic hash, so the same text always yields the same contact id across
		/// runs, unlike string.GetHashCode. It returns 0 for null or empty text. For "ab" it gives
		/// (23*31+97)*31+98 = 25208. Long texts wrap around in the default unchecked context.
		/// </summary>
		private int HashString(string text)
		{
		    if (string.IsNullOrEmpty(text))
		    {
		        return 0;
		    }
		
		    int hash = 23;
		    foreach (var c in text)
		    {
		        hash = (hash * 31) + (int)c;
		    }
		
		    return hash;
		}
    }
}
