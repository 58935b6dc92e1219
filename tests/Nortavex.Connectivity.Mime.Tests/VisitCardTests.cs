/*
 * Tests the vCard converter in both directions without a database. Item builds a bare business
 * item by reflection, with integer, date or string properties named as asked. Read fills a contact
 * item from vCard bytes through ConvertToPrivateContact. The first test writes a card item with
 * ConvertToBytes and reads the text back, checking where each card field lands. The second feeds
 * hand-written vCard 3.0 text to show how types and order choose the contact's slots. Item takes
 * the portal from Portal.CurrentInstance, which the constructor's login sets up.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Connectivity.Mime.Vcf;
using OblaTec.BusinessSuite.Personnels;
using OblaTec.BusinessSuite.Personnels.Contacts;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;
using DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum;

namespace Nortavex.Connectivity.Mime.Tests
{
	/// <summary>Business cards written as vCard text and vCard text read into a contact.</summary>
	public class VisitCardTests
	{
		/// <summary>
		/// Reaches members of any visibility, instance or static, for the reflective setup.
		/// </summary>
		private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

		/// <summary>The portal the converter looks countries up in: the one a login leaves (the application's
		/// current portal, which the other tests of this project share).</summary>
		public VisitCardTests()
		{
			LoggedInPortal.Begin();
		}

		/// <summary>An item of type T holding the given properties (strings unless named as dates).</summary>
		private static T Item<T>(params string[] names) where T : BusinessItem
		{
			// No constructor runs, so each field the properties need is set by hand below.
			var item = (T)FormatterServices.GetUninitializedObject(typeof(T));
			var properties = (BusinessProperties)Activator.CreateInstance(typeof(BusinessProperties), Any, null,
				new object[] { Portal.CurrentInstance, item }, null);
			// The backing field of the WithEvents member: the item's own change handlers stay unhooked.
			typeof(BusinessItem).GetField("_m_Properties", Any).SetValue(item, properties);
			// Both invalid-property collections start out empty.
			typeof(BusinessItem).GetField("m_InvalidProperties", Any).SetValue(item, new Hashtable());
			typeof(BusinessItem).GetField("m_InvalidProperyList", Any).SetValue(item, new ArrayList());
			// _ID gives integer, a name ending in Birthday gives date, anything else string. So
			// PersonnelContact_Country_Dimension_ID is an integer and PersonnelContact_Birthday a
			// date.
			foreach (var name in names)
				properties.Add(name, name.EndsWith("_ID") ? DataType.tInteger : name.EndsWith("Birthday") ? DataType.tDate : DataType.tString);
			return item;
		}

		/// <summary>
		/// Contact field names without the PersonnelContact_ prefix, which Read and Value add.
		/// </summary>
		private static readonly string[] ContactFields =
		{
			"FirstName", "MiddleName", "LastName", "Salutation", "Nickname", "Birthday", "Title", "Remarks",
			"Street", "City", "Region", "PostalCode", "Country_Dimension_ID",
			"Company_Street", "Company_City", "Company_Region", "Company_PostalCode", "Company_Country_Dimension_ID",
			"Company_Email1", "Company_Email2", "Email1", "Email2", "Email3", "Email4",
			"Company_Phone1", "Company_Phone2", "Company_Mobile1", "Company_Mobile2", "Company_Fax1", "Company_Fax2",
			"Company_Pager1", "Company_Pager2", "Phone1", "Phone2", "Phone3", "Phone4", "Mobile1", "Mobile2",
			"Fax1", "Fax2", "Pager1", "Pager2", "Company_Website1", "Company_Website2", "Website1", "Website2",
			"Company_Department", "Company_Name", "Company_Function",
		};

		/// <summary>
		/// Builds an empty contact with every contact field and fills it from the UTF-8 bytes of
		/// the vCard text.
		/// </summary>
		private static StandardContact Read(string vcf)
		{
			var contact = Item<StandardContact>(Array.ConvertAll(ContactFields, f => "PersonnelContact_" + f));
			new VisitCardConverter().ConvertToPrivateContact(contact, Encoding.UTF8.GetBytes(vcf));
			return contact;
		}

		/// <summary>
		/// Reads a contact field as a string, by its name without the prefix.
		/// </summary>
		private static string Value(BusinessItem item, string field) => item.Properties["PersonnelContact_" + field].ValueAsString;

		[Fact]
		public void Card_written_as_vcard_is_read_back_into_a_contact()
		{
			// The card's properties. The country and mobile fields exist but are left unset.
			var card = Item<VCard>("VCard_FirstName", "VCard_LastName", "VCard_Title", "VCard_Salutation", "VCard_Business",
				"VCard_Department", "VCard_Function", "VCard_Private_Street", "VCard_Private_City", "VCard_Private_Postalcode",
				"VCard_Private_Country_Dimension_ID", "VCard_Street", "VCard_City", "VCard_Postalcode", "VCard_Country_Dimension_ID",
				"VCard_Business_Phone1", "VCard_Business_Phone2", "VCard_Business_Fax", "VCard_Business_Mobile",
				"VCard_Private_Phone", "VCard_Private_Fax", "VCard_Private_Mobile", "VCard_Business_Email", "VCard_Private_Email",
				"VCard_Business_Website", "VCard_Private_Website");
			// Sets a card property by its name without the VCard_ prefix.
			void Set(string field, string value) => card.Properties["VCard_" + field].Value = value;
			// The last name contains a semicolon, the vCard field separator. The test expects it
			// back whole, so the writer and reader must keep it from splitting the name.
			Set("FirstName", "Anna"); Set("LastName", "Muster; Meier"); Set("Title", "Dr."); Set("Salutation", "Frau");
			Set("Business", "Muster AG"); Set("Department", "Einkauf"); Set("Function", "Leiterin");
			Set("Private_Street", "Gartenweg 3"); Set("Private_City", "Zürich"); Set("Private_Postalcode", "8000");
			Set("Street", "Industriestrasse 1"); Set("City", "Bern"); Set("Postalcode", "3000");
			Set("Business_Phone1", "031 111"); Set("Business_Phone2", "031 222"); Set("Business_Fax", "031 333");
			Set("Private_Phone", "044 444"); Set("Private_Fax", "044 555");
			Set("Business_Email", "anna@muster.example"); Set("Private_Email", "anna@home.example");
			Set("Business_Website", "https://muster.example"); Set("Private_Website", "https://anna.example");

			var bytes = new VisitCardConverter().ConvertToBytes(card);
			var contact = Read(Encoding.UTF8.GetString(bytes));

			// The output is vCard text beginning with BEGIN:VCARD.
			Assert.StartsWith("BEGIN:VCARD", Encoding.UTF8.GetString(bytes));
			Assert.Equal(new[] { "Anna", "Muster; Meier", "Frau", "Dr.", "Muster AG", "Einkauf", "Leiterin" },
				Array.ConvertAll(new[] { "FirstName", "LastName", "Salutation", "Title", "Company_Name", "Company_Department", "Company_Function" },
					f => Value(contact, f)));
			// The card's private address is the contact's address; its business address (a work
			// address) is the company address.
			Assert.Equal("Gartenweg 3|Zürich|8000", Value(contact, "Street") + "|" + Value(contact, "City") + "|" + Value(contact, "PostalCode"));
			Assert.Equal("Industriestrasse 1|Bern|3000", Value(contact, "Company_Street") + "|" + Value(contact, "Company_City") + "|" + Value(contact, "Company_PostalCode"));
			// Business mail, phones, fax and website go to the company slots (1, or 2 for the
			// second phone), and the private ones to the contact's slot 1.
			Assert.Equal("anna@muster.example|anna@home.example", Value(contact, "Company_Email1") + "|" + Value(contact, "Email1"));
			Assert.Equal("031 111|031 222|031 333", Value(contact, "Company_Phone1") + "|" + Value(contact, "Company_Phone2") + "|" + Value(contact, "Company_Fax1"));
			Assert.Equal("044 444|044 555", Value(contact, "Phone1") + "|" + Value(contact, "Fax1"));
			Assert.Equal("https://muster.example|https://anna.example", Value(contact, "Company_Website1") + "|" + Value(contact, "Website1"));
		}

		[Fact]
		public void Reading_picks_addresses_phones_and_mails_by_type_and_fills_only_the_slots_there_are()
		{
			// N lists last, first, middle and salutation in that order, so Peter is the middle
			// name. There are six EMAIL lines, one of them marked PREF.
			var contact = Read(string.Join("\r\n",
				"BEGIN:VCARD", "VERSION:3.0", "N:Keller;Hans;Peter;Herr;", "NICKNAME:Hänsel", "BDAY:1970-02-03",
				"ADR;TYPE=WORK:;;Hauptgasse 9;Thun;BE;3600;", "ADR:;;Seeweg 1;Spiez;BE;3700;",
				"TEL;TYPE=CELL:079 1", "TEL;TYPE=HOME,CELL:079 2", "TEL;TYPE=HOME,VOICE:033 1",
				"EMAIL;TYPE=INTERNET:a@x.example", "EMAIL:b@x.example", "EMAIL:c@x.example", "EMAIL:d@x.example", "EMAIL:e@x.example",
				"EMAIL;TYPE=INTERNET,PREF:p@x.example",
				"NOTE:erste Zeile", "NOTE:zwei\\, drei", "END:VCARD", ""));

			// The birthday is read as a date property and formatted for the comparison.
			Assert.Equal("Peter|Hänsel|1970-02-03", Value(contact, "MiddleName") + "|" + Value(contact, "Nickname") + "|"
				+ ((DateTime)contact.Properties["PersonnelContact_Birthday"].Value).ToString("yyyy-MM-dd"));
			// With no home address the first address of any type is the private one.
			Assert.Equal("Hauptgasse 9|Thun|BE", Value(contact, "Street") + "|" + Value(contact, "City") + "|" + Value(contact, "Region"));
			// The WORK address also fills the company address.
			Assert.Equal("Hauptgasse 9|3600", Value(contact, "Company_Street") + "|" + Value(contact, "Company_PostalCode"));
			// A bare cell number is a company mobile; home+cell a private mobile.
			Assert.Equal("079 1|079 2|033 1", Value(contact, "Company_Mobile1") + "|" + Value(contact, "Mobile1") + "|" + Value(contact, "Phone1"));
			// PREF makes p@ the company mail even though it comes last. Email1 holds a@ and Email4
			// holds d@, following the order of the lines.
			Assert.Equal("p@x.example|a@x.example|d@x.example", Value(contact, "Company_Email1") + "|" + Value(contact, "Email1") + "|" + Value(contact, "Email4"));
			// The two NOTE lines are joined with the platform newline, and the escaped comma is
			// unescaped.
			Assert.Equal("erste Zeile" + Environment.NewLine + "zwei, drei", Value(contact, "Remarks"));
		}
	}
}
