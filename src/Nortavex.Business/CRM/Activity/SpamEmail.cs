/*
 * E-mail activity held as spam, with actions to release it. OnPostServerEvent sends create events
 * for private items to the assigned person instead of the usual recipients. It does the same for
 * updates of this item when the private flag was not just changed. ConvertToEmail unblocks the
 * sender, then records the To recipients, converts the item to the regular e-mail object and
 * repoints mapping rows, all in one transactional script.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex.ObjectModel;
using VB = Microsoft.VisualBasic;

namespace Nortavex.Business.CRM.Activity
{
	public class SpamEmail : Email
	{
		protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
		{
			base.OnPostServerEvent(se, ref cancel);

			// Create events qualify always, update events only when they concern this item's id,
			// and either kind only while the item is private.
			if (
				((se.EventType == ServerEventEnum.CreateEvent) ||
				 ((se.EventType == ServerEventEnum.UpdateEvent) &&
				  Equals(se.Item_ID, ID))) && IsPrivate())
			{
				// An update that just changed the private flag is not redirected and passes
				// through as usual.
				if (se.EventType == ServerEventEnum.CreateEvent || !Properties["Activity_Private_Dimension_ID"].HasChanged)
				{
					var pid = Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
					// With no assigned person (0), nothing is redirected and cancel stays
					// unchanged.
					if (pid != 0)
					{
						PostServerEvent(se.Dbs, se.EventType, se.Source_ID, pid, se.Filter);
						cancel = true;
					}
				}
			}
		}

		[CallableAction(CallableActionMode.None)]
		public void ConvertToEmail()
		{
			// UnblockSender executes its own scripts first, so its changes remain even if the
			// conversion below fails.
			UnblockSender();

			var tagInputs = new List<TagInput>();
			var recipients = Properties["Activity_To"].ValueAsString;

			if (!String.IsNullOrEmpty(recipients))
			{
				// Recipients are split on ';' and each one is trimmed before its tag input is
				// built.
				foreach (string recipient in recipients.Split(';'))
				{
					var recipienTagInput = CreateEmailTagInput(recipient.Trim());
					tagInputs.Add(recipienTagInput);
				}
			}

			using (var script = Portal.CreateTransactionalDBScript())
			{
				new RecipientTagInputCollection(tagInputs).SaveToDBScript(this, script, RecipientType.EmailTo);

				var emailBoi = Portal.ConfigurationInfo.BusinessObjectInfos[Portal.EmailBusinessObjectGUID];
				ConvertTo(emailBoi, script);

				// Each statement moves rows keyed by this item's id to the e-mail object's BOID,
				// queued after the conversion in the same script.
				script.AddSQLIgnoreException("UPDATE terpInterfacesMappings SET InterfaceMapping_Item_BOID = @1 WHERE InterfaceMapping_Item_ID = @2",
											 new object[] { emailBoi.ID, ID });
				script.AddSQLIgnoreException("UPDATE terpExchangeMappings SET ExchangeMapping_Item_BOID = @1 WHERE ExchangeMapping_Item_ID = @2",
											 new object[] { emailBoi.ID, ID });
				script.AddSQLIgnoreException("UPDATE terpPop3Mappings SET Pop3Mapping_Item_BOID = @1 WHERE Pop3Mapping_Item_ID = @2",
											 new object[] { emailBoi.ID, ID });

				script.Execute();
			}
		}

		[CallableAction(CallableActionMode.None)]
		public void UnblockSender()
		{
			// The assigned team is handled first, then the assigned person; an id of 0 is skipped.
			var ids = new[]
			{
				Properties["Activity_AssignedTo_Team_ID"].ValueAsInt64,
				Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64
			};
			foreach (var id in ids)
			{
				if (id != 0)
				{
					// Looks for a sender keyword owned by this id whose text equals the From
					// value; a result of 0 means there is nothing to delete.
					var spamWordId = Convert.ToInt64(GetSQLValue(
						"SELECT SpamKeyword_ID FROM terpSpamKeywords WHERE SpamKeyword_Text = " +
						Properties["Activity_From"].GetValueSQL(true, VB.DateFormat.GeneralDate) +
						" AND SpamKeyword_User_ID=" + id + " AND SpamKeyword_CheckFrom=1"));
					if (spamWordId != 0)
					{
						Portal.DeleteItem(spamWordId, Constants.Activities.Objects.SpamWord.Id, null, null);
					}
					var emailAddressValue = Properties["Activity_From"].ValueAsString;
					// The address is stored lowercased in terpEmailsSent.
					emailAddressValue = emailAddressValue.ToLower(CultureInfo.InvariantCulture);
					using (DBScript script = Portal.CreateTransactionalDBScript())
					{
						// The count and the conditional insert run in one transactional script, so
						// a row is added only when none exists yet for this address and id.
						script.AddSelect("RowCount", "SELECT COUNT(*) AS cnt FROM terpEmailsSent WHERE EmailSent_Address = " + BW2GlobalModule.CDBStr(emailAddressValue) +
						                             " AND EmailSent_User_ID = " + id);
						script.AddIf(DBCondition.CompareValue, "[{ResultSet.RowCount.cnt}] = 0");
						script.AddSQL("INSERT INTO terpEmailsSent (EmailSent_Address, EmailSent_User_ID) VALUES (@1, " + id + ")", emailAddressValue);
						script.AddEndIf();
						script.Execute();
					}
				}
			}
		}
	}
}
