/*
 * Builds a telephone-call activity for a missed call and queues its save into the given script.
 * Execute tries to link the caller number to an account, account contact, personnel or personnel
 * contact. It then sets a localized subject, a reminder, the caller number and an assignee, taken
 * by default from the event's user id.
 */
using System.Collections.Generic;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Nortavex.Business;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Activity.Phone.PhoneCallTaskPolicy
{
	public class CreateTaskPolicy : PhoneCallTaskPolicyBase
	{
		private const string MissedCallSubjectTemplate = "TelephoneHandler.CallMissedFromNumber";
		protected PhoneCallEvent phoneCallEvent;
		private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Client.Tapi");

		public CreateTaskPolicy(IEnumerable<PhoneCallEvent> events, PhoneCallEvent phoneCallEvent) : base(events)
		{
			this.phoneCallEvent = phoneCallEvent;
		}

		public override void Execute(DBScript dbs)
		{
			try
			{
				// When nothing matches, infoAccount is null and the activity is saved without any
				// account or personnel link.
				var infoAccount = ResolveCallerInfo.ResolveNumberToAccount(phoneCallEvent.CallerNumber, false);

				var telephoneCall = (TelephoneCall) dbs.Portal.CreateItem(Constants.Activities.Objects.TelephoneCall.Guid, false);
				if (infoAccount != null)
				{
					// Change notifications stay off while the link fields are written and come
					// back on before the validation rules are refreshed. An account contact sets
					// both the contact and its account.
					telephoneCall.SuppressPropertyChanged = true;
					if (infoAccount.CallerInfoType == ResolveCallerInfo.InfoType.Account)
					{
						telephoneCall.Properties["Activity_Account_ID"].Value = infoAccount.ItemId;
					}
					else if (infoAccount.CallerInfoType == ResolveCallerInfo.InfoType.AccountContact)
					{
						telephoneCall.Properties["Activity_AccountContact_ID"].Value = infoAccount.ItemId;
						telephoneCall.Properties["Activity_Account_ID"].Value = infoAccount.ContactAccountId;
					}
					else if (infoAccount.CallerInfoType == ResolveCallerInfo.InfoType.Personel)
					{
						telephoneCall.Properties["Activity_Personnel_ID"].Value = infoAccount.ItemId;
					}
					else if (infoAccount.CallerInfoType == ResolveCallerInfo.InfoType.PersonelContact)
					{
						telephoneCall.Properties["Activity_PersonnelContact_ID"].Value = infoAccount.ItemId;
					}
					telephoneCall.SuppressPropertyChanged = false;

					telephoneCall.UpdateUserValidationRulesSQL();
				}

				// The template key carries English fallback text; the date uses the general "g"
				// pattern.
				var subject = new LocalizableMessage(MissedCallSubjectTemplate, "Missed call from [{callingNumber}] on [{date:g}]");
				subject.SetString("callingNumber", phoneCallEvent.CallerNumber);
				subject.SetDateTime("date", phoneCallEvent.Date);
				telephoneCall.Properties["Activity_Subject"].Value = LocalizableMessageTranslator.Translate(subject);

				// With no start date on the new item, the reminder is based on the current time.
				// It is then moved one minute earlier, e.g. a 10:00 start gives a 09:59 reminder.
				var reminderDate = telephoneCall.Properties["Activity_DateStart"].IsEmpty ? System.DateTime.Now : telephoneCall.Properties["Activity_DateStart"].ValueAsDateTime;
				reminderDate = reminderDate.AddMinutes(-1);

				telephoneCall.SetReminder(reminderDate);
				telephoneCall.Properties["Activity_To"].Value = phoneCallEvent.CallerNumber;
				telephoneCall.Properties["Activity_AssignedTo_Personnel_ID"].Value = CalculateEmployeeForAssignTo();
				// The save is only queued in dbs; the row is written when the caller executes the
				// script.
				telephoneCall.SaveAndCloseToDBScript(dbs, false);
			}
			catch (System.Exception ex)
			{
				ts.Error(ex, "Failed to create missing call object with reminder");
				// The failure is logged and rethrown, so the caller sees it and can abandon the
				// script.
				throw;
			}

		}

		/// <summary>
		/// Override point for choosing the assignee; the default is the user stored on the event
		/// that built this policy.
		/// </summary>
		protected virtual long CalculateEmployeeForAssignTo() => phoneCallEvent.UserId;
	}
}
