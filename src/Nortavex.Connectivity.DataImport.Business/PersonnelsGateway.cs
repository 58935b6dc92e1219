/*
 * Imports employees through the shared Gateway, resolving existing ones by User_Code unless
 * another resolver is passed in. A password from the gateway's Password configuration element is
 * required; ImportItem sets it for every imported person and reports when the stored password
 * differs from it. Numbered Personnel_EmailN values become email account items, with the first
 * non-empty one marked default and written to the personnel row. Accounts are created only when
 * ImportItems has set up the email resolver, which it does for options other than CreateAlways.
 */
using System;
using System.Collections;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Portal = OblaTec.BW2Browser.Portal;

namespace Nortavex.Connectivity.DataImport
{
	public class PersonnelsGateway : Gateway, IGateway
	{
		private KeyFieldTableResolver m_EMailResolver;
		private string m_Password = string.Empty;

		public PersonnelsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
			: base(p, config, resolver, itemResolver)
		{
			XElement passwordElement = config.GatewayElement.Element("Password");
			if (passwordElement != null)
			{
				this.m_Password = passwordElement.Value;
			}
			else
			{
				this.m_Password = string.Empty;
			}
			this.m_BOGUID = Nortavex.Business.Constants.Organization.Objects.Employee.Guid;
			if (itemResolver == null)
			{
				this.m_ItemResolver = new KeyFieldTableResolver(p, "User_Code");
			}
		}

		/// <summary>
		/// Writes the password back so that a saved configuration can be read again by the
		/// constructor.
		/// </summary>
		protected override void AddSpecificConfigurationSettings(System.Xml.Linq.XElement gatewayElement)
		{
			gatewayElement.Add(new XElement("Password", m_Password));
		}

		protected override void ImportItems(XDocument XMLData)
		{
			if (String.IsNullOrEmpty(m_Password))
			{
				throw new ArgumentException("For import personnels necesarry to set password");
			}
			if (ImportOption != ImportOption.CreateAlways)
			{
				// Existing email accounts are looked up by the pair (person id, address), so the
				// same address is not created twice for one person.
				this.m_EMailResolver = new KeyFieldTableResolver(this.m_Portal, new string[] { "EmailAccount_Item_ID", "EmailAccount_Email" });
				this.m_EMailResolver.Initialize();
			}
			base.ImportItems(this.m_XMLData);
		}

		protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
		{
			if (this.ActivationAfterImport && bItem.ID == 0L)
			{
				bItem.Properties["Personnel_ImportRequiresActivation"].Value = true;
			}
			base.ImportItem(bItem, values, dbs);
			string password = string.Empty;
			// A new person has no id yet, so the password is set against the resolver string of
			// its GUID inside the script.
			if (bItem.ID == 0L)
			{
				password = m_Portal.User.SetPassword(ResolveID.GetResolverString(dbs, bItem.GUID), dbs, m_Password);
			}
			else
			{
				password = m_Portal.User.SetPassword(bItem.ID.ToString(), dbs, m_Password);
			}
			if (password != m_Password)
			{
				this._OnAction(bItem, "IMPORT Personnels - Password for User (" + bItem.GUID + ") reset to: '" + password + "'");
			}
			bool defaultEmail = true;
			int emailCounter = 1;
			// Reads Personnel_Email1, Personnel_Email2 and so on, stopping at the first missing
			// number. Example: Email1 "", Email2 "a@x", Email3 "b@x" makes a@x the default and b@x
			// not. An empty value neither creates an account nor uses up the default flag.
			while (values.ContainsKey("Personnel_Email" + emailCounter))
			{
				string email = values["Personnel_Email" + emailCounter] as String;
				if (email != "")
				{
					if (m_EMailResolver != null)
					{
						if (this.m_EMailResolver.ResolveID(new string[] { bItem.ID.ToString(), email }) == null)
						{
							this.CreateEmailAccount(email, bItem, defaultEmail, dbs);
						}
					}
					// The default flag is used up even when the address already exists, so a later
					// address never becomes default in its place.
					defaultEmail = false;
				}
				emailCounter++;
			}
		}

		private void CreateEmailAccount(string email, BusinessItem bPerson, bool defaultEmail, DBScript dbs)
		{
			BusinessItem bEmailAccount = m_Portal.CreateItem(Nortavex.Business.Constants.Activities.Objects.EmailAccount.Guid, true);
			if (bPerson.ID == 0)
			{
				bEmailAccount.Properties["EmailAccount_Item_ID"].ManagedValue = new ResolveID(bPerson.UniqueId, true);
			}
			else
			{
				bEmailAccount.Properties["EmailAccount_Item_ID"].ManagedValue = bPerson.ID;
			}
			bEmailAccount.Properties["EmailAccount_Item_BOID"].ManagedValue = m_Portal.GetItemIDbyGUID(m_BOGUID);
			bEmailAccount.Properties["EmailAccount_Email"].ManagedValue = email;
			bEmailAccount.Properties["EmailAccount_IsDefault"].ManagedValue = defaultEmail;
			bEmailAccount.SaveAndCloseToDBScript(dbs);

			// Sets the person's default email account column, using resolver strings for ids that
			// exist only inside the script.
			if (defaultEmail)
			{
				if (bPerson.ID == 0)
				{
					dbs.AddSQL("UPDATE terpPersonnels SET Personnel_Default_EmailAccount_ID=" + ResolveID.GetResolverString(dbs, bEmailAccount.GUID) + " WHERE Personnel_ID=" + ResolveID.GetResolverString(dbs, bPerson.GUID));
				}
				else
				{
					dbs.AddSQL("UPDATE terpPersonnels SET Personnel_Default_EmailAccount_ID=" + ResolveID.GetResolverString(dbs, bEmailAccount.GUID) + " WHERE Personnel_ID=" + bPerson.ID);
				}
			}
		}
	}
}
