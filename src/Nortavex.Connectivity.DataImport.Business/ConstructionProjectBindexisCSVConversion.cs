/*
 * Turns each parsed CSV row in m_Items into a "project" element under the "projects" root that
 * CreateRoot puts in m_XMLData. WriteItem reads values by fixed zero-based column indexes and
 * writes them as project attributes, then adds details, categories, company roles and contacts
 * through the private helpers. Company blocks are found by their start columns in
 * AddressColumnOffsets, and each account field is read at a fixed distance from that start.
 * Contact IDs are numbers built from the company ID and a hash of the last name, and row or cost
 * errors go to _OnError.
 */
using System;
using System.Xml.Linq;
using Nortavex.BW2Client.Extensions;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.DataImport
{
	public class ConstructionProjectBindexisCSVConversion : CSVConversion
	{
		/// <summary>
		/// Role codes are paired by index with AddressColumnOffsets, and WriteItem indexes this
		/// array with a counter bounded by that array's length, so both must keep the same length
		/// and order (nine entries each).
		/// </summary>
		private readonly string[] AddressRoleTypes = { "2020", "1010", "1020", "3040",
			"3050", "3020", "4010", "4020", "4040" };

		private readonly int[] AddressColumnOffsets = { ColumnOffsetArchitect, ColumnOffsetClient,
			ColumnOffsetClientRepresentative, ColumnOffsetHlkp, ColumnOffsetSanitary, ColumnOffsetElectricity,
			ColumnOffsetContractor, ColumnOffsetGeneralContractor, ColumnOffsetEngineer };


		private const int ColumnProjectId = 0;
		private const int ColumnParcelNumbers = 1;
		private const int ColumnTitle = 2;
		private const int ColumnCountry = 3;
		private const int ColumnAddress1 = 4;
		private const int ColumnAddress2 = 5;
		private const int ColumnAddress3 = 6;
		private const int ColumnCity = 7;
		private const int ColumnZipCode = 8;
		private const int ColumnRegionName = 9;
		private const int ColumnRegionCode = 10;
		private const int ColumnDescription = 11;
		private const int ColumnRemarks = 13;
		private const int ColumnConstructionStage = 14;
		private const int ColumnCosts = 15;
		private const int ColumnNumberOfBuildings = 16;
		private const int ColumnNumberOfAppartments = 17;
		private const int ColumnNumberOfStoreys = 18;
		private const int ColumnLanguage = 25;
		private const int ColumnConstructionStartDate = 26;
		private const int ColumnProjectStartDate = 28;
		private const int ColumnConstructionAllowedDate = 29;

		private const int ColumnRoofType = 19;
		private const int ColumnHeatingType = 20;
		private const int ColumnConstructionType = 21;
		private const int ColumnFacade = 22;
		private const int ColumnUse = 23;
		private const int ColumnSolar = 24;

		// Project categories
		private const int NumberOfCategories = 6;
		/// <summary>
		/// Category block i uses columns 30+3i to 32+3i, so the six blocks cover columns 30 to 47
		/// and end just before the first company block at 48.
		/// </summary>
		private const int ColumnProjectCategoryName = 30;
		private const int ColumnProjectCategoryId = 31;
		private const int ColumnProjectCategoryParentCategory = 32;


		// Addresses
		private const int ColumnAccountId = 0;
		/// <summary>
		/// Account columns are offsets added to a block's start column. For example, the client's
		/// name is at 75+1=76. Offset 0 holds the company ID, which WriteItem also uses to decide
		/// whether the block is present.
		/// </summary>
		private const int ColumnAccountName = 1;
		private const int ColumnAccountStreet = 2;
		private const int ColumnAccountCity = 5;
		private const int ColumnAccountZipCode = 6;
		private const int ColumnAccountRegion = 7;
		private const int ColumnAccountCountry = 9;
		private const int ColumnAccountCountyCode = 10;
		private const int ColumnAccountPhone = 11;
		private const int ColumnAccountFax = 12;
		private const int ColumnAccountEmail = 13;
		private const int ColumnAccountWebSite = 14;
		private const int ColumnAccountPOBox = 15;

		private const int ColumnAccountContactSalutation = 20;
		private const int ColumnAccountContactFirstName = 21;
		private const int ColumnAccountContactLastName = 22;

		/// <summary>
		/// The second contact uses offsets 24 to 26. From the third block on, blocks are only 24
		/// columns apart, so these offsets would reach into the next block; WriteItem therefore
		/// reads them only for the first two blocks.
		/// </summary>
		private const int ColumnAccountContact2Salutation = 24;
		private const int ColumnAccountContact2FirstName = 25;
		private const int ColumnAccountContact2LastName = 26;

		/// <summary>
		/// The start columns of the company blocks, as AddressColumnOffsets lists them.
		/// </summary>
		private const int ColumnOffsetArchitect = 48;
		/// <summary>
		/// The first two blocks are 27 columns wide (48 and 75), and the later ones are 24 wide
		/// (102, 126, … 246).
		/// </summary>
		private const int ColumnOffsetClient = 75;
		private const int ColumnOffsetClientRepresentative = 102;
		private const int ColumnOffsetHlkp = 126;
		private const int ColumnOffsetSanitary = 150;
		private const int ColumnOffsetElectricity = 174;
		private const int ColumnOffsetContractor = 198;
		private const int ColumnOffsetGeneralContractor = 222;
		private const int ColumnOffsetEngineer = 246;




		public ConstructionProjectBindexisCSVConversion(DataImportConfig config) : base(config) { }

		/// <summary>
		/// Adds no settings of its own and only runs the base behaviour.
		/// </summary>
		protected override void AddSpecificConfigurationSettings(XElement conversionElement)
		{
			base.AddSpecificConfigurationSettings(conversionElement);
		}

		protected override void CreateRoot()
		{
			// Every successful WriteItem appends to this root, so the root must exist before the
			// first item is written.
			m_XMLData = new XDocument(
				new XElement("projects"));
		}

		/// <summary>
		/// The output has no header element, so this writes nothing.
		/// </summary>
		protected override void WriteHeader() { }

		protected override void WriteItem()
		{
			// A null row means there is nothing to convert.
			if (m_Items != null)
			{
				try
				{
					// "Deutsch" becomes "D" and "Français" becomes "F", using a case-sensitive
					// comparison. Any other non-empty value is written unchanged.
					string language = m_Items[ColumnLanguage];
					if (!String.IsNullOrEmpty(language))
					{
						if (String.Compare(language, "Deutsch") == 0)
						{
							language = "D";
						}
						else if (String.Compare(language, "Français") == 0)
						{
							language = "F";
						}
					}

					// Both id and externid take the project ID, and planstage code and name share
					// one column. A row too short for an index, or a null value given to
					// XAttribute, throws, and the catch below reports it.
					var project = new XElement("project",
						new XAttribute("id", m_Items[ColumnProjectId]),
						new XAttribute("externid", m_Items[ColumnProjectId]),
						new XAttribute("title", m_Items[ColumnTitle]),
						new XAttribute("country_name", m_Items[ColumnCountry]),
						new XAttribute("street", m_Items[ColumnAddress1]),
						new XAttribute("wo_ext_street2", m_Items[ColumnAddress2]),
						new XAttribute("wo_ext_street3", m_Items[ColumnAddress3]),
						new XAttribute("postcode", m_Items[ColumnZipCode]),
						new XAttribute("town", m_Items[ColumnCity]),
						new XAttribute("district_code", m_Items[ColumnRegionCode]),
						new XAttribute("district_name", m_Items[ColumnRegionName]),
						new XAttribute("planstage_code", m_Items[ColumnConstructionStage]),
						new XAttribute("planstage_name", m_Items[ColumnConstructionStage]),
						new XAttribute("wo_ext_project_alloweddate", m_Items[ColumnConstructionAllowedDate]),
						new XAttribute("wo_ext_project_startdate", m_Items[ColumnProjectStartDate]),
						new XAttribute("startdate", m_Items[ColumnConstructionStartDate]),
						new XAttribute("structures", m_Items[ColumnNumberOfBuildings]),
						new XAttribute("apartments", m_Items[ColumnNumberOfAppartments]),
						new XAttribute("storeys", m_Items[ColumnNumberOfStoreys]),
						new XAttribute("wo_ext_parcel_numbers", m_Items[ColumnParcelNumbers]),
						new XAttribute("wo_ext_language_id", language),
						new XAttribute("valuedescr", m_Items[ColumnDescription]),
						new XAttribute("startdescr", m_Items[ColumnRemarks]));

					// The value attribute is added only when the cost parses, so an unparsable
					// cost drops just this attribute, not the row.
					string cost = GetCostValue();
					if (!String.IsNullOrEmpty(cost))
					{
						project.Add(new XAttribute("value", cost));
					}

					// Each detail code is the German label plus the cell value, such as "Dachtyp:"
					// followed by the roof value. An empty cell adds no detail.
					AddProjectDetail(project, ColumnHeatingType, "Heizungsart:");
					AddProjectDetail(project, ColumnFacade, "Fassade:");
					AddProjectDetail(project, ColumnSolar, "Solar:");
					AddProjectDetail(project, ColumnRoofType, "Dachtyp:");
					AddProjectDetail(project, ColumnConstructionType, "Konstruktion:");
					AddProjectDetail(project, ColumnUse, "Verwendung:");

					for (int i = 0; i < NumberOfCategories; i++)
					{
						int offset = i * 3;

						// For i=2 the offset is 6, so the code is read from column 37, the name
						// from 36 and the parent from 38.
						AddProjectCategory(project, ColumnProjectCategoryId + offset, ColumnProjectCategoryName + offset, ColumnProjectCategoryParentCategory + offset);
					}


					for (int i = 0; i < AddressColumnOffsets.Length; i++)
					{
						// A company block with an empty ID column is skipped along with its
						// contacts. The companyrole id is the block index i, which AddContact
						// writes back as companyrole_id to link the contact.
						if (!String.IsNullOrEmpty(m_Items[AddressColumnOffsets[i]]))
						{
							project.Add(new XElement("companyrole",
								new XAttribute("roletype_code", AddressRoleTypes[i]),
								new XAttribute("roletype_name", AddressRoleTypes[i]),
								new XAttribute("id", i),
								new XElement("company",
									new XAttribute("id", m_Items[AddressColumnOffsets[i]]),
									new XAttribute("name1", m_Items[AddressColumnOffsets[i] + ColumnAccountName]),
									new XAttribute("street", m_Items[AddressColumnOffsets[i] + ColumnAccountStreet]),
									new XAttribute("pobox", m_Items[AddressColumnOffsets[i] + ColumnAccountPOBox]),
									new XAttribute("postcode", m_Items[AddressColumnOffsets[i] + ColumnAccountZipCode]),
									new XAttribute("town", m_Items[AddressColumnOffsets[i] + ColumnAccountCity]),
									new XAttribute("country_name", m_Items[AddressColumnOffsets[i] + ColumnAccountCountry]),
									new XAttribute("country_code", m_Items[AddressColumnOffsets[i] + ColumnAccountCountyCode]),
									new XAttribute("province_name", m_Items[AddressColumnOffsets[i] + ColumnAccountRegion]),
									new XAttribute("phone", m_Items[AddressColumnOffsets[i] + ColumnAccountPhone]),
									new XAttribute("fax", m_Items[AddressColumnOffsets[i] + ColumnAccountFax]),
									new XAttribute("email", m_Items[AddressColumnOffsets[i] + ColumnAccountEmail]),
									new XAttribute("website", m_Items[AddressColumnOffsets[i] + ColumnAccountWebSite]))));

							AddContact(project, i, ColumnAccountContactSalutation, ColumnAccountContactFirstName, ColumnAccountContactLastName);
							if (i < 2)
							{
								AddContact(project, i, ColumnAccountContact2Salutation, ColumnAccountContact2FirstName, ColumnAccountContact2LastName);
							}
						}
					}


					// The project is added and counted only when every step above succeeded.
					// Clearing m_Items keeps the same row from being written twice.
					m_XMLData.Root.Add(project);
					m_Items = null;
					m_RecordCount++;
				}
				catch (Exception ex)
				{
					// On failure the row is handed to _OnError, and m_Items and m_RecordCount stay
					// as they were.
					_OnError(m_Items, ex.Message);
				}
			}
		}


		private void AddProjectDetail(XElement project, int columnIndex, string identifierPrefix)
		{
			if (!String.IsNullOrEmpty(m_Items[columnIndex]))
			{
				project.Add(new XElement("projectdetail",
					new XAttribute("detailtype_code", identifierPrefix + m_Items[columnIndex]),
					new XAttribute("detailtype_name", identifierPrefix + m_Items[columnIndex])));
			}
		}


		/// <summary>
		/// The category is skipped when its code cell is empty. A non-empty parent becomes a
		/// prefix: parent "A" with code "12" gives "A:12", and the same prefix goes before the
		/// name.
		/// </summary>
		private void AddProjectCategory(XElement project, int codeColumnIndex, int nameColumnIndex, int prefixColumnIndex)
		{
			if (!String.IsNullOrEmpty(m_Items[codeColumnIndex]))
			{
				string prefix = String.IsNullOrEmpty(m_Items[prefixColumnIndex])
					? ""
					: m_Items[prefixColumnIndex] + ":";

				project.Add(new XElement("projectcategory",
					new XAttribute("category_code", prefix + m_Items[codeColumnIndex]),
					new XAttribute("category_name", prefix + m_Items[nameColumnIndex])));
			}
		}


		/// <summary>
		/// The offsets are relative to the start column of the block with index addressIndex. A
		/// contact is written only when its last name is not blank or whitespace.
		/// </summary>
		private void AddContact(XElement project, int addressIndex, int saluationOffset, int firstNameOffset, int lastNameOffset)
		{
			string lastName = m_Items[AddressColumnOffsets[addressIndex] + lastNameOffset];

			if (!String.IsNullOrWhiteSpace(lastName))
			{
				string firstName = m_Items[AddressColumnOffsets[addressIndex] + firstNameOffset];
				string salutation = m_Items[AddressColumnOffsets[addressIndex] + saluationOffset];

				// contact name is not unique enough for numeric ID, and we don't know the username (since we have to create one)
				long numericId = 0;
				// The company ID is written as company_id unchanged; only the contact's id uses
				// the numeric form.
				string addressIdValue = m_Items[AddressColumnOffsets[addressIndex]];

				// use the address ID if it is a number
				if (!Int64.TryParse(addressIdValue, out numericId))
				{
					// otherwise use a hash
					numericId = HashString(addressIdValue);
				}

				// the address ID is shifted and the hash of the last name added to form the contact ID
				numericId = (numericId << 4) + HashString(lastName);

				// Worked example: company ID "1234" and last name "A" give 1234<<4 = 19744 plus
				// HashString("A") = 778, so the contact id is 20522.
				project.Add(new XElement("contactrole",
					new XAttribute("company_id", addressIdValue),
					new XAttribute("companyrole_id", addressIndex),
					new XElement("contact",
						new XAttribute("id", numericId.ToString()),
						new XAttribute("salutation_name", salutation),
						new XAttribute("firstname", firstName),
						new XAttribute("lastname", lastName)
						)));
			}
		}


		/// <summary>
		/// Parses with Decimal.Parse under the current culture and returns the value re-formatted
		/// by decimal.ToString. An empty cell returns an empty string without reporting anything.
		/// </summary>
		private string GetCostValue()
		{
			string cost = m_Items[ColumnCosts];

			if (String.IsNullOrEmpty(cost))
			{
				return String.Empty;
			}
			else
			{
				try
				{
					decimal value = Decimal.Parse(cost);

					return value.ToString();
				}
				catch (Exception ex)
				{
					// Reports the bad cost and returns an empty string, so WriteItem leaves out
					// the value attribute but still writes the project.
					_OnError(cost, String.Format("Value {0} has incorrect format: {1}",
						cost, ex.Message));
					return String.Empty;
				}
			}
		}


		/// <summary>
		/// Starts at 23, and for each character multiplies by 31 and adds the character code, with
		/// null or empty text giving 0. For example, "AB" gives 23*31+65=778, then 778*31+66=24184.
		/// </summary>
		private int HashString(string text)
		{
			if (String.IsNullOrEmpty(text)) return 0;

			int hashCode = 23;

			foreach (char character in text)
			{
				hashCode = hashCode * 31 + character;
			}

			return hashCode;
		}
	}
}
