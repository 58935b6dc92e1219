/*
 * Converts between business VCard items, vCard data and private contacts using the vCards library.
 * ConvertToBytes maps VCard properties onto a vCard object and serializes it as UTF-8 without a
 * byte order mark. AddVcfAttachment wraps those bytes as a .vcf attachment on a MailBee message,
 * and can open the item by id first. ConvertToPrivateContact goes the other way: it guesses the
 * text encoding, parses the bytes and copies names, emails, addresses, phones and websites into
 * numbered contact properties. The private helpers filter by type using priority lists, drop empty
 * values on export and cap each imported list at the number of slots the contact has.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MailBee.Mime;
using vCards;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite.Personnels;
using OblaTec.BusinessSuite.Personnels.Contacts;

namespace Nortavex.Connectivity.Mime.Vcf
{
	public class VisitCardConverter : IVisitCardConverter
	{
		public byte[] ConvertToBytes(VCard vCard)
		{
			// The library's vCard object is built fresh for each call, and the business item
			// passed in is only read.
			vCard v = new vCard();

			// N: given names, family names, ...
			v.GivenName = vCard.Properties["VCard_FirstName"].ValueAsString;
			v.FamilyName = vCard.Properties["VCard_LastName"].ValueAsString;
			// Title is exported as the name suffix and salutation as the name prefix;
			// ConvertToPrivateContact reads the suffix back into PersonnelContact_Title.
			v.NameSuffix = vCard.Properties["VCard_Title"].ValueAsString;
			v.NamePrefix = vCard.Properties["VCard_Salutation"].ValueAsString;

			// Organization
			v.Organization = vCard.Properties["VCard_Business"].ValueAsString;
			v.Department = vCard.Properties["VCard_Department"].ValueAsString;
			// The business function becomes the vCard title, which the import side copies to
			// PersonnelContact_Company_Function.
			v.Title = vCard.Properties["VCard_Function"].ValueAsString;

			// private delivery address		
			vCardDeliveryAddress aPrivate = new vCardDeliveryAddress();
            // A home address and a work address are both added on every call, even when all their
            // fields are empty, because nothing here checks the values.
            aPrivate.AddressType = vCardDeliveryAddressTypes.Home;
			aPrivate.Street = vCard.Properties["VCard_Private_Street"].ValueAsString;
			aPrivate.City = vCard.Properties["VCard_Private_City"].ValueAsString;
			aPrivate.PostalCode = vCard.Properties["VCard_Private_Postalcode"].ValueAsString;
			// The country is stored as a dimension id, so the cache is asked for its text; the
			// import side turns the name back into an id with StandardContact.GetCountryIdByName.
			aPrivate.Country = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(vCard.Properties["VCard_Private_Country_Dimension_ID"].ValueAsInt64);
			v.DeliveryAddresses.Add(aPrivate);

			// business delivery address
			vCardDeliveryAddress aBusiness = new vCardDeliveryAddress();
			aBusiness.AddressType = vCardDeliveryAddressTypes.Work;
			aBusiness.Street = vCard.Properties["VCard_Street"].ValueAsString;
			aBusiness.City = vCard.Properties["VCard_City"].ValueAsString;
			aBusiness.PostalCode = vCard.Properties["VCard_Postalcode"].ValueAsString;
			aBusiness.Country = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(vCard.Properties["VCard_Country_Dimension_ID"].ValueAsInt64);
            v.DeliveryAddresses.Add(aBusiness);

			// Phones
			AddPhone(v.Phones, vCard.Properties["VCard_Business_Phone1"].ValueAsString, vCardPhoneTypes.Work | vCardPhoneTypes.Voice);
			// Each number is added only when it is non-empty; GetPhones later compares these flag
			// combinations exactly on import.
			AddPhone(v.Phones, vCard.Properties["VCard_Business_Phone2"].ValueAsString, vCardPhoneTypes.Work | vCardPhoneTypes.Voice);
            AddPhone(v.Phones, vCard.Properties["VCard_Business_Fax"].ValueAsString, vCardPhoneTypes.WorkFax);
            AddPhone(v.Phones, vCard.Properties["VCard_Business_Mobile"].ValueAsString, vCardPhoneTypes.Work | vCardPhoneTypes.Voice | vCardPhoneTypes.Cellular);
            AddPhone(v.Phones, vCard.Properties["VCard_Private_Phone"].ValueAsString, vCardPhoneTypes.Home | vCardPhoneTypes.Voice);
            AddPhone(v.Phones, vCard.Properties["VCard_Private_Fax"].ValueAsString, vCardPhoneTypes.HomeFax);
            AddPhone(v.Phones, vCard.Properties["VCard_Private_Mobile"].ValueAsString, vCardPhoneTypes.Home | vCardPhoneTypes.Voice | vCardPhoneTypes.Cellular);

			// E-Mail Adresses
            AddEmail(v.EmailAddresses, vCard.Properties["VCard_Business_Email"].ValueAsString, true);
            // The business address is marked preferred and the private one is not; on import,
            // GetEmails uses that flag to send preferred addresses to the company email slots.
            AddEmail(v.EmailAddresses, vCard.Properties["VCard_Private_Email"].ValueAsString, false);

			// Websites
            AddWebsite(v.Websites, vCard.Properties["VCard_Business_Website"].ValueAsString, vCardWebsiteTypes.Work);
            AddWebsite(v.Websites, vCard.Properties["VCard_Private_Website"].ValueAsString, vCardWebsiteTypes.Home);

			// writer settings
			vCardStandardWriter writer = new vCardStandardWriter();			
			// The writer stamps this product id into the serialized card.
			writer.ProductId = "NortaVex Prime";

			// Serializing the vCard instance and returning the byte array					
			using (MemoryStream ms = new MemoryStream())
			{
				// UTF8Encoding(false) writes no byte order mark, so the bytes start directly with
				// the vCard text and fit the charset=utf-8 content type used in AddVcfAttachment.
				using (StreamWriter sw = new StreamWriter(ms, new UTF8Encoding(false)))
				{
					writer.Write(v, sw, "utf-8");
					// StreamWriter buffers text, so without this flush the array could miss the
					// tail of the card.
					sw.Flush();

					ms.Position = 0;
					return ms.ToArray();
				}
			}
		}

        public void ConvertToPrivateContact(StandardContact contact, byte[] content)
        {
			// This encoding is only a fallback: the StreamReader below is also told to detect byte
			// order marks, and a mark found in the data takes precedence.
			Encoding encoding = GetEncoding(content);

			// read given vCard data
            vCard v = null;
            using (StreamReader sr = new StreamReader(new MemoryStream(content), encoding, true))
            {
                // Parsing happens inside the using block, so the reader and stream are disposed
                // once the vCard object has been filled.
                v = new vCard(sr);
            }

			// fill contact properties...

			// N:
            contact.Properties["PersonnelContact_FirstName"].Value = v.GivenName;
			contact.Properties["PersonnelContact_MiddleName"].Value = v.AdditionalNames;
            contact.Properties["PersonnelContact_LastName"].Value = v.FamilyName;
            contact.Properties["PersonnelContact_Salutation"].Value = v.NamePrefix;

            // Nickname
            if (v.Nicknames.Count > 0)
            {
                // Only the first nickname is kept; the others are dropped.
                contact.Properties["PersonnelContact_Nickname"].Value = v.Nicknames[0];
            }

            // BirthDate
            if (v.BirthDate.HasValue)
            {
                // The birthday is written only when the card has one; otherwise any existing value
                // on the contact stays.
                contact.Properties["PersonnelContact_Birthday"].Value = v.BirthDate.Value;
            }

            // Title:
            contact.Properties["PersonnelContact_Title"].Value = v.NameSuffix;
            
            // Note:
            contact.Properties["PersonnelContact_Remarks"].Value = CompileNotes(v.Notes);

			// Email
			string[] emails = GetEmails(v.EmailAddresses, true);
			// Preferred addresses fill PersonnelContact_Company_Email1 and 2, and any beyond two
			// are ignored; for preferred addresses a, b and c, only a and b are written.
			for (int i = 0; i < Math.Min(emails.Length, 2); i++)
			{
				contact.Properties["PersonnelContact_Company_Email" + (i + 1)].Value = emails[i];
			}
			emails = GetEmails(v.EmailAddresses, false);
			// Non-preferred addresses fill up to four private slots, PersonnelContact_Email1 to
			// PersonnelContact_Email4.
			for (int i = 0; i < Math.Min(emails.Length, 4); i++)
			{
				contact.Properties["PersonnelContact_Email" + (i + 1)].Value = emails[i];
			}

			// Address (Private)
			vCardDeliveryAddress privateAddress = GetAddress(v.DeliveryAddresses, vCardDeliveryAddressTypes.Home, vCardDeliveryAddressTypes.Default);
			// Home is tried before Default (see GetAddress); when neither matches, the private
			// address properties keep their current values.
			if (privateAddress != null)
			{
				contact.Properties["PersonnelContact_Street"].Value = privateAddress.Street;
				contact.Properties["PersonnelContact_City"].Value = privateAddress.City;
				contact.Properties["PersonnelContact_Region"].Value = privateAddress.Region;
				contact.Properties["PersonnelContact_PostalCode"].Value = privateAddress.PostalCode;
				contact.Properties["PersonnelContact_Country_Dimension_ID"].Value = StandardContact.GetCountryIdByName(privateAddress.Country);
			}

			// Address (Business)
			vCardDeliveryAddress businessAddress = GetAddress(v.DeliveryAddresses, vCardDeliveryAddressTypes.Work);
            // Only a Work address is used for the company fields; when there is none, those fields
            // are left unchanged.
            if (businessAddress != null)
            {
                contact.Properties["PersonnelContact_Company_Street"].Value = businessAddress.Street;
                contact.Properties["PersonnelContact_Company_City"].Value = businessAddress.City;
                contact.Properties["PersonnelContact_Company_Region"].Value = businessAddress.Region;
                contact.Properties["PersonnelContact_Company_PostalCode"].Value = businessAddress.PostalCode;
                contact.Properties["PersonnelContact_Company_Country_Dimension_ID"].Value = StandardContact.GetCountryIdByName(businessAddress.Country);
            }

			// Phones
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Company_Phone", 2, vCardPhoneTypes.Work | vCardPhoneTypes.Voice, vCardPhoneTypes.Work);
            // Each ImportPhones call first takes numbers whose type equals the first priority
            // exactly, then the next, and writes at most the given count to prefix1, prefix2 and
            // so on; for Company_Mobile a Work|Cellular number comes before a plain Cellular one.
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Company_Mobile", 2, vCardPhoneTypes.Work | vCardPhoneTypes.Cellular, vCardPhoneTypes.Cellular);
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Company_Fax", 2, vCardPhoneTypes.WorkFax, vCardPhoneTypes.Fax);
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Company_Pager", 2, vCardPhoneTypes.Work | vCardPhoneTypes.Pager, vCardPhoneTypes.Pager);
            // Private phones have four slots: numbers typed Home|Voice come first, then those
            // typed only Home.
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Phone", 4, vCardPhoneTypes.Home | vCardPhoneTypes.Voice, vCardPhoneTypes.Home);
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Mobile", 2, vCardPhoneTypes.Home | vCardPhoneTypes.Cellular);
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Fax", 2, vCardPhoneTypes.HomeFax);
            this.ImportPhones(contact, v.Phones, "PersonnelContact_Pager", 2, vCardPhoneTypes.Home | vCardPhoneTypes.Pager);

			// Websites (for work, home)
            string[] webSites = GetWebSites(v.Websites, vCardWebsiteTypes.Work); 
            // Up to two Work sites go to the company website slots; a site whose type includes
            // Work among other flags still counts.
            for(int i = 0; i < Math.Min(webSites.Length, 2); i++)
            {
                contact.Properties["PersonnelContact_Company_Website" + (i + 1)].Value = webSites[i];
            }            
            
            string[] privateWebSites = GetWebSites(v.Websites, vCardWebsiteTypes.Home);            
            for (int i = 0; i < Math.Min(privateWebSites.Length, 2); i++)
            {
                contact.Properties["PersonnelContact_Website" + (i + 1)].Value = privateWebSites[i];
            }

            // Department
			contact.Properties["PersonnelContact_Company_Department"].Value = v.Department;

            // Organization
			contact.Properties["PersonnelContact_Company_Name"].Value = v.Organization;

            // Title
			contact.Properties["PersonnelContact_Company_Function"].Value = v.Title;
        }

		public void AddVcfAttachment(long vCardId, MailMessage message)
		{
			VCard v = null;

			try
			{
				// The item is opened read-only because it is only serialized; v stays null if
				// OpenItem throws, which the finally block checks.
				v = (VCard)Portal.CurrentInstance.OpenItem(vCardId, BusinessItem.OpenStyle.OpenReadOnly, null);
				this.AddVcfAttachment(v, message);
			}
			finally
			{
				if (v != null)
				{
					// Closing the item in finally releases it even when conversion or attaching
					// fails.
					v.Close();
				}
			}
		}

		public void AddVcfAttachment(VCard biVCard, MailMessage message)
		{
			// The attachment is named after VCard_Name plus .vcf and sent Base64-encoded, so the
			// UTF-8 bytes pass through transport unchanged.
			message.Attachments.Add(this.ConvertToBytes(biVCard),
				biVCard.Properties["VCard_Name"].ValueAsString + ".vcf",
				null,
				"text/vcard; charset=utf-8",
				null,
				0,
				MailTransferEncoding.Base64);
		}

		private void AddPhone(vCardPhoneCollection phones, string number, vCardPhoneTypes type)
		{
			// Null or empty numbers are skipped, so the card holds no blank phone entries.
			if (!String.IsNullOrEmpty(number))
			{
				phones.Add(new vCardPhone(number, type));
			}
		}

        private void AddEmail(vCardEmailAddressCollection emails, string address, bool isPreferred)
		{
			if (!String.IsNullOrEmpty(address))
			{
				vCardEmailAddress mail = new vCardEmailAddress(address);
				mail.IsPreferred = isPreferred;
				emails.Add(mail);
			}
		}

        private void AddWebsite(vCardWebsiteCollection webSites, string address, vCardWebsiteTypes type)
		{
			// Empty URLs are skipped in the same way as empty phones and email addresses.
			if (!String.IsNullOrEmpty(address))
			{
                webSites.Add(new vCardWebsite(address, type));
			}
		}

        private string CompileNotes(vCardNoteCollection notes)
        {
            // An empty collection yields an empty string, which the caller still writes to the
            // remarks property.
            if (notes.Count == 0)
            {
                return string.Empty;
            }

            StringBuilder sb = new StringBuilder();
            bool isFirst = true;
            foreach (vCardNote note in notes)
            {
                // A newline goes between notes but none follows the last one, so notes x and y
                // become x, Environment.NewLine, y.
                if (!isFirst)
                {
                    sb.Append(Environment.NewLine);
                }
                sb.Append(note.Text);
                isFirst = false;
            }
            return sb.ToString();
        }

		private string[] GetEmails(vCardEmailAddressCollection emails, bool isPreferred)
		{
			List<string> preferredEmails = new List<string>();
			foreach (vCardEmailAddress ea in emails)
			{
				// IsPreferred must match exactly: true collects only preferred addresses and false
				// only the others, in card order.
				if (ea.IsPreferred == isPreferred)
				{
					preferredEmails.Add(ea.Address);
				}
			}
			return preferredEmails.ToArray();
		}

        private vCardDeliveryAddress GetAddress(vCardDeliveryAddressCollection addresses, params vCardDeliveryAddressTypes[] typePriorities)
		{
            // With no addresses there is nothing to match, so null is returned and the caller
            // skips that block.
            if (addresses.Count == 0)
            {
                return null;
            }

			// iterate type priorities
			foreach (vCardDeliveryAddressTypes type in typePriorities)
			{
				// iterate addresses
				foreach (vCardDeliveryAddress da in addresses)
				{
					// A type matches when it contains every flag of the priority. Priorities are
					// tried in order, and the first matching address in collection order wins, so
					// with Home then Default, a Home address anywhere beats a Default one listed
					// earlier.
					if ((da.AddressType & type) == type)
					{
						return da;
					}
				}
			}
			return null;
		}

		private void ImportPhones(StandardContact contact, vCardPhoneCollection phones,
			string propertyNamePrefix, int propertyCount, params vCardPhoneTypes[] typePriorities)
		{
            string[] phoneNumbers = this.GetPhones(phones, typePriorities);
            for (int i = 0; i < Math.Min(phoneNumbers.Length, propertyCount); i++)
			{
				contact.Properties[propertyNamePrefix + (i + 1)].Value = phoneNumbers[i];
			}
		}

		private string[] GetPhones(vCardPhoneCollection phones, params vCardPhoneTypes[] typePriorities)
		{
            List<string> numbers = new List<string>();
			foreach (vCardPhoneTypes type in typePriorities)
			{
				foreach (vCardPhone ph in phones)
				{
					// Unlike GetAddress, the phone type must equal the priority exactly, so a
					// Work|Voice|Cellular number does not match Work|Cellular. Numbers already
					// collected are skipped, so within one call each number appears once, in
					// priority order.
					if (ph.PhoneType == type && !numbers.Contains(ph.FullNumber))
					{
						numbers.Add(ph.FullNumber);
					}
				}
			}
            return numbers.ToArray();
		}

        private string[] GetWebSites(vCardWebsiteCollection webSites, params vCardWebsiteTypes[] typePriorities)
        {
            List<string> sites = new List<string>();
            foreach (vCardWebsiteTypes type in typePriorities)
            {
                foreach (vCardWebsite ws in webSites)
                {
                    // Websites use flag containment, as GetAddress does, with the same duplicate
                    // check on the URL.
                    if ((ws.WebsiteType & type) == type && !sites.Contains(ws.Url))
                    {
                        sites.Add(ws.Url);
                    }
                }
            }
            return sites.ToArray();
        }

		private Encoding GetEncoding(byte[] content)
		{
			// Fewer than four bytes cannot hold every mark checked below, so the system default
			// encoding is used.
			if (content.Length < 4)
			{
				return Encoding.Default;
			}

			// The leading bytes are compared with known byte order marks in turn, and the first
			// match decides the encoding.
			if (content[0] == 0x2B && content[1] == 0x2F && content[2] == 0x76)
			{
				return Encoding.UTF7;
			}
			else if (content[0] == 0xEF && content[1] == 0xBB && content[2] == 0xBF)
			{
				return Encoding.UTF8;
			}
			else if (content[0] == 0xFF && content[1] == 0xFE)
			{
				return Encoding.Unicode;
			}
			else if (content[0] == 0xFE && content[1] == 0xFF)
			{
				return Encoding.BigEndianUnicode;
			}
			else if (content[0] == 0x00 && content[1] == 0x00 && content[2] == 0xFE && content[3] == 0xFF)
			{
				return Encoding.UTF32;
			}
			else
			{
				// Without a recognized mark, the data is read as UTF-8.
				return Encoding.UTF8;
			}
		}
	}
}
