/*
 * Keeps account credit-limit messages up to date. A singleton listener collects the ids of changed
 * accounts and sales and purchase documents from the application's create and update events, and
 * pulls the 'CalcCreditLimit' job-engine entry forward. When that job runs it takes the collected
 * ids and builds one SQL query that totals sales and purchase balances per account, joined with
 * existing limit messages. It then calls AccountLimitMessageUpdater twice per account, once for
 * the sales side and once for the purchase side, and reschedules itself. If the registry switch is
 * off, it instead removes the listener and deletes every limit message.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Diagnostics;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Business.Sales
{
	#region AccountCreditLimitMessageUpdaterCacheLists

	/// <summary>
	/// Immutable-by-convention snapshot of the three id lists that the listener hands to the job in
	/// one call; the getters return the lists themselves, not copies.
	/// </summary>
	class AccountCreditLimitMessageUpdaterCacheLists
	{
		#region members
		private List<Int64> m_AccountIds;
		private List<Int64> m_PurchaseDocumentIds;
		private List<Int64> m_SalesDocumentIds;
		#endregion

		public AccountCreditLimitMessageUpdaterCacheLists(List<Int64> accountIds, List<Int64> purchaseDocumentIds, List<Int64> salesDocumentIds)
		{
			this.m_AccountIds = accountIds;
			this.m_PurchaseDocumentIds = purchaseDocumentIds;
			this.m_SalesDocumentIds = salesDocumentIds;
		}

		public List<Int64> GetAccountList()
		{
			return m_AccountIds;
		}
		public List<Int64> GetPurchaseDocumentList()
		{
			return m_PurchaseDocumentIds;
		}
		public List<Int64> GetSalesDocumentList()
		{
			return m_SalesDocumentIds;
		}

		/// <summary>
		/// True only when no account, purchase document or sales document id was collected; the job
		/// treats this as a request to evaluate every account.
		/// </summary>
		public bool AreListsEmpty
		{
			get
			{
				return m_AccountIds.Count == 0 && m_PurchaseDocumentIds.Count == 0 && m_SalesDocumentIds.Count == 0;
			}
		}
	}

	#endregion

	#region AccountCreditLimitMessageUpdaterListener

	/// <summary>
	/// Process-wide collector of changed item ids, created on demand by the job and shared between
	/// event threads and the job thread; the lists are guarded by locking on the instance.
	/// </summary>
	internal class AccountCreditLimitMessageUpdaterListener : IDisposable
	{
		#region source

		public static TraceSource ts = new TraceSource("Business.Logistics");

		#endregion

		#region Members

		// portal
		private Portal portal;

		// list of account ids that were changed
		private List<long> accountIds;

		// list of purchase document ids that were changed
		private List<long> purchaseDocumentIds;

		// list of sales document ids that were changed
		private List<long> salesDocumentIds;

		// date of the next update performed after list changes
		private DateTime LastUpdateByChanges;

		/// <summary>
		/// Set to "now" after an unrestricted run; the job skips an empty-list run while this is
		/// less than one day old.
		/// </summary>
		public DateTime LastUpdateForAllAccounts { get; set; }

		// process boids of purchase documents
		private HashSet<long> purchaseDocumentBoids;

		// process boids of sales documents
		private HashSet<long> salesDocumentBoids;

		/// <summary>
		/// Business-object id of accounts, resolved once so each event only needs an integer
		/// comparison.
		/// </summary>
		private long accountBoid;

		#endregion Members

		/// <summary>
		/// Resolves the business-object ids of the four sales and four purchase document types plus
		/// the account type, then subscribes to item events. LastUpdateForAllAccounts starts one
		/// day back, so the first empty-list run is not skipped by the age test.
		/// </summary>
		private AccountCreditLimitMessageUpdaterListener(Portal portal)
		{
			this.portal = portal;
			accountIds = new List<long>();
			purchaseDocumentIds = new List<long>();
			salesDocumentIds = new List<long>();
			salesDocumentBoids = new HashSet<long>();
			salesDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Sales.Objects.Invoice.Guid));
			salesDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Sales.Objects.CreditNote.Guid));
			salesDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Sales.Objects.Refund.Guid));
			salesDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Sales.Objects.Payment.Guid));
			accountBoid = portal.GetItemIDbyGUID(Constants.Accounts.Objects.Account.Guid);

			purchaseDocumentBoids = new HashSet<long>();
			purchaseDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Purchase.Objects.Invoice.Guid));
			purchaseDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Purchase.Objects.CreditNote.Guid));
			purchaseDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Purchase.Objects.Payment.Guid));
			purchaseDocumentBoids.Add(portal.GetItemIDbyGUID(Constants.Purchase.Objects.Refund.Guid));

			LastUpdateForAllAccounts = DateTime.Now.AddDays(-1);

			portal.Application.ItemCreated += Application_ItemChanged;
			portal.Application.ItemUpdated += Application_ItemChanged;
		}

		#region instance

		/// <summary>
		/// Singleton held across job runs; DisposeInstance sets it back to null so the next
		/// CreateInstance subscribes again.
		/// </summary>
		public static AccountCreditLimitMessageUpdaterListener _instance;

		/// <summary>
		/// Double-checked creation: the portal passed on later calls is ignored once an instance
		/// exists.
		/// </summary>
		public static AccountCreditLimitMessageUpdaterListener CreateInstance(Portal portal)
		{
			if (_instance == null)
			{
				lock (typeof(AccountCreditLimitMessageUpdaterListener))
				{
					if (_instance == null)
					{
						_instance = new AccountCreditLimitMessageUpdaterListener(portal);
					}
				}
			}
			return _instance;
		}

		/// <summary>
		/// Unsubscribes and drops the singleton; ids collected but not yet fetched by GetIds are
		/// lost.
		/// </summary>
		public static void DisposeInstance(Portal portal)
		{
			if (_instance != null)
			{
				lock (typeof(AccountCreditLimitMessageUpdaterListener))
				{
					if (_instance != null)
					{
						_instance.Dispose();
						_instance = null;
					}
				}
			}
		}

		#endregion instance

		#region events handling

		/// <summary>
		/// Sorts each created or updated item by its business-object id into one of the three
		/// lists, skipping duplicates, and pulls the job forward. Items of any other type are
		/// ignored, and exceptions are logged rather than passed back to the event source.
		/// </summary>
		private void Application_ItemChanged(long ItemID, OblaTec.BW2Browser.Infos.BusinessObjectInfo boi)
		{
			try
			{
				if (accountBoid == boi.ID)
				{
					lock (this)
					{
						if (!accountIds.Contains(ItemID))
						{
							accountIds.Add(ItemID);
							ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit calculation is sheduled for an account {0}", ItemID);
						}
					}

					ScheduleJob();
				}
				else if (purchaseDocumentBoids.Contains(boi.ID))
				{
					lock (this)
					{
						if (!purchaseDocumentIds.Contains(ItemID))
						{
							purchaseDocumentIds.Add(ItemID);
							ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit calculation is sheduled for a purchase document: {0} {1}", boi.CurrentCaption, ItemID);
						}
					}
					ScheduleJob();
				}
				else if (salesDocumentBoids.Contains(boi.ID))
				{
					lock (this)
					{
						if (!salesDocumentIds.Contains(ItemID))
						{
							salesDocumentIds.Add(ItemID);
							ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit calculation is sheduled for a sales document: {0} {1}", boi.CurrentCaption, ItemID);
						}
					}
					ScheduleJob();
				}
			}
			catch (Exception e)
			{
				portal.Trace.Log(e, this);
			}
		}

		#endregion events handling

		#region process Ids

		/// <summary>
		/// Copies and clears all three lists inside one lock, so ids arriving while the job runs
		/// are kept for the next run rather than lost or processed twice.
		/// </summary>
		public AccountCreditLimitMessageUpdaterCacheLists GetIds()
		{
			lock (this)
			{
				List<Int64> accountsTmp = new List<Int64>(accountIds);
				List<Int64> purchaseDocTmp = new List<Int64>(purchaseDocumentIds);
				List<Int64> salesDocTmp = new List<Int64>(salesDocumentIds);
				accountIds.Clear();
				purchaseDocumentIds.Clear();
				salesDocumentIds.Clear();

				return new AccountCreditLimitMessageUpdaterCacheLists(accountsTmp, purchaseDocTmp, salesDocTmp);
			}
		}

		#endregion process Ids

		#region job engine scheduling

		/// <summary>
		/// Throttles database writes: e.g. a change at 10:00:00 sets the entry's scheduled date to
		/// 10:00:15, and further changes before 10:00:15 do nothing, because the job is already due
		/// then. Only the entry with no processor command and dimension code 'CalcCreditLimit' is
		/// moved.
		/// </summary>
		private void ScheduleJob()
		{
			if (LastUpdateByChanges < DateTime.Now)
			{
				using (OblaTec.BW2Browser.Database.DBScript s = portal.CreateDBScript())
				{
					LastUpdateByChanges = DateTime.Now.AddSeconds(15);
					s.AddSQL("UPDATE terpJobEngineEntries SET " +
										"JobEngineEntry_ScheduledDate= {ts '" + LastUpdateByChanges.ToString("yyyy-MM-dd HH:mm:ss") + "'} " +
										"FROM terpJobEngineEntries " +
										"INNER JOIN terpDimensions ON Dimension_ID=JobEngineEntry_ProcessorJob_ID " +
										"WHERE JobEngineEntry_ProcessorCommand_ID IS NULL AND Dimension_Code='CalcCreditLimit'");
					s.Execute();
				}
			}
		}

		#endregion job engine scheduling

		#region IDisposable Members

		public void Dispose()
		{
			portal.Application.ItemCreated -= Application_ItemChanged;
			portal.Application.ItemUpdated -= Application_ItemChanged;
		}

		#endregion IDisposable Members
	}

	#endregion

	#region AccountCreditLimitMessageUpdaterJob

	/// <summary>
	/// Job-engine command that applies the collected changes, or a daily full pass, to the
	/// credit-limit messages.
	/// </summary>
	internal class AccountCreditLimitMessageUpdaterJob : OblaTec.BW2Browser.JobEngine.JobCommandBase
	{
		#region source

		public static TraceSource ts = new TraceSource("Business.Logistics");

		#endregion

		#region Constants

		private const string ItemMessageGuid = "b32531fa-6756-45b7-8294-395b8706b1c6";
		private const string RegistrySettingLimitMonitoringActive = "b287a5ec-84e5-4bf3-99de-53f21338dee2";
		private const string DebitMessageCategory = "e889640f-52c9-43e0-9f6e-6c3a0cfa8c91";
		private const string CreditMessageCategory = "5df14565-df84-4314-b6f6-8427b5eb75f9";

		#endregion Constants

		#region IJobCommand Members
		/// <summary>
		/// Cancellation marks the job Interrupted without rescheduling; any other failure is
		/// logged, shown as a warning, marked Completed and rescheduled in 15 minutes.
		/// </summary>
		public override void OnExecute()
		{
			base.OnExecute();
			try
			{
				if (base.Portal.RegistryEntryBoolean(RegistrySettingLimitMonitoringActive))
				{
					UpdateLimits();
				}
				else
				{
					DeactivateLimitRecalculation();
				}
			}
			catch (OblaTec.BW2Browser.BusinessObjects.BW2CancelledException)
			{
				ts.TraceEvent(TraceEventType.Warning, 1, "Credit limit update job has been cancelled");
				base.Status = ResultCode.Interrupted;
			}
			catch (Exception e)
			{
				ts.TraceEvent(TraceEventType.Error, 1, "Credit limit update job failed: " + e.Message);
				base.UpdateJob("Limit message update failed", 0, 0, 0, 0, OblaTec.BW2Browser.JobEngine.JobNotificationIcon.ID.Warning);
				base.Status = ResultCode.Completed;
				Reschedule();
			}
		}

		#endregion

		/// <summary>
		/// Skips the run when nothing changed and either a full pass happened within the last day
		/// or IsInTimeFrame returns false; otherwise it runs a restricted pass, or a full pass when
		/// the lists are empty.
		/// </summary>
		private void UpdateLimits()
		{
			AccountCreditLimitMessageUpdaterListener listener = AccountCreditLimitMessageUpdaterListener.CreateInstance(base.Portal);
			AccountCreditLimitMessageUpdaterCacheLists cacheLists = listener.GetIds();
			if (cacheLists.AreListsEmpty
				&& (listener.LastUpdateForAllAccounts >= DateTime.Now.AddDays(-1)
				|| !IsInTimeFrame())
				)
			{
				Reschedule();
				return;
			}

			// Credit side: per account, invoices and refunds add their base-currency total and
			// credit notes and payments subtract it, e.g. invoice 1000 and payment 600 give 400.
			// The LEFT JOIN keeps accounts without matching documents, with a null sum.
			StringBuilder sqlCreditLimitUpdate = new StringBuilder();
			sqlCreditLimitUpdate.Append(
@"SELECT COALESCE(creditTbl.Account_ID, debitTbl.Account_ID) AS Account_ID, totalSales, totalPurchases, creditLimit, debitLimit, creditMessage.ItemMessage_ID AS creditMessageID, debitMessage.ItemMessage_ID AS debitMessageID FROM 
(SELECT Account_ID, SUM(
CASE WHEN SalesDocument_BOID = [{GetItemIDByGuid(7265cc81-e817-4790-a3eb-3a7a048498ce)}][{--Invoice--}] THEN SalesDocument_AmountTotalBC
WHEN SalesDocument_BOID = [{GetItemIDByGuid(f7bb890d-c2eb-4867-8e9f-09c36a11419e)}][{--Credit Note--}] THEN -SalesDocument_AmountTotalBC
WHEN SalesDocument_BOID = [{GetItemIDByGuid(1edebacb-73c6-496c-9005-ac9ab9ac79f6)}][{--Refund--}] THEN SalesDocument_AmountTotalBC
WHEN SalesDocument_BOID = [{GetItemIDByGuid(7d4c451b-71bb-463c-92a6-94ddc3b08552)}][{--Payment--}] THEN -SalesDocument_AmountTotalBC
ELSE 0 END
) totalSales,
MIN(Account_Sales_CreditLimit) creditLimit FROM terpAccounts 
LEFT JOIN terpSalesDocuments ON SalesDocument_Account_ID = Account_ID 
AND SalesDocument_Edit_Status_Dimension_ID NOT IN ([{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}][{-- Deleted--}], [{GetItemIDbyGuid(a1d3e17e-4dcf-4549-afd3-340ffd2aaed4)}][{-- In Edit--}])
AND SalesDocument_Status_Dimension_ID = [{GetItemIDbyGuid(dc47d658-b927-4643-8244-f166baed424a)}][{-- Status Debtor--}]
AND SalesDocument_BOID IN ([{GetItemIDByGuid(7265cc81-e817-4790-a3eb-3a7a048498ce)}][{--Invoice--}],
[{GetItemIDByGuid(f7bb890d-c2eb-4867-8e9f-09c36a11419e)}][{--Credit Note--}], [{GetItemIDByGuid(1edebacb-73c6-496c-9005-ac9ab9ac79f6)}][{--Refund--}],
[{GetItemIDByGuid(7d4c451b-71bb-463c-92a6-94ddc3b08552)}][{--Payment--}])
");
			// The credit side is restricted to changed accounts OR accounts of changed sales
			// documents. If only purchase documents changed, 'WHERE 1=0' leaves this side empty.
			// If nothing changed, there is no WHERE and every account is included.
			bool addOr = false;
			if (cacheLists.GetAccountList().Count != 0)
			{
				sqlCreditLimitUpdate.Append(" WHERE  ( Account_ID IN ( ");
				sqlCreditLimitUpdate.Append(String.Join(",", cacheLists.GetAccountList()));
				sqlCreditLimitUpdate.Append(") ");
				addOr = true;
				ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit update job is executing for {0} account(s)", cacheLists.GetAccountList().Count);
			}
			if (cacheLists.GetSalesDocumentList().Count != 0)
			{
				if (!addOr)
				{
					sqlCreditLimitUpdate.Append(" WHERE ( ");
				}
				else
				{
					// The ")))" below closes the subquery's IN, the outer IN and the parenthesis
					// opened after WHERE.
					sqlCreditLimitUpdate.Append(" OR");
				}
				sqlCreditLimitUpdate.Append(" Account_ID IN ( SELECT SalesDocument_Account_ID FROM terpSalesDocuments WHERE SalesDocument_ID IN ( ");
				sqlCreditLimitUpdate.Append(String.Join(", ", cacheLists.GetSalesDocumentList()));
				sqlCreditLimitUpdate.Append("))) ");
				addOr = true;
				ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit update job is executing for {0} sales document(s)", cacheLists.GetSalesDocumentList().Count);
			}
			else if (addOr)
			{
				// Only account ids were given here, so only the WHERE parenthesis is still open.
				sqlCreditLimitUpdate.Append(") ");
			}
			else if (cacheLists.GetPurchaseDocumentList().Count != 0)
			{
				sqlCreditLimitUpdate.Append("WHERE 1=0 ");
			}
			// A FULL OUTER JOIN lets an account that appears on only one side still produce a row;
			// COALESCE in the outer SELECT supplies its id.
			sqlCreditLimitUpdate.Append(
				" GROUP BY Account_ID) AS creditTbl FULL OUTER JOIN  "
				+
@"
(SELECT Account_ID, SUM(
CASE WHEN PurchaseDocument_BOID = [{GetItemIDByGuid(342d83f4-b83c-4b0b-8815-5088b192b7e2)}][{--Invoice--}] THEN PurchaseDocument_AmountTotal
WHEN PurchaseDocument_BOID = [{GetItemIDByGuid(2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5)}][{--Credit Note--}] THEN -PurchaseDocument_AmountTotal
WHEN PurchaseDocument_BOID = [{GetItemIDByGuid(ac8b765d-575b-4ece-8582-4d6918bb1d90)}][{--Refund--}] THEN PurchaseDocument_AmountTotal
WHEN PurchaseDocument_BOID = [{GetItemIDByGuid(c18189a0-dc77-4dbd-8ff9-fdd28de84c42)}][{--Payment--}] THEN -PurchaseDocument_AmountTotal
ELSE 0 END
) totalPurchases,
MIN(Account_Purchase_CreditLimit) debitLimit FROM terpAccounts 
LEFT JOIN terpPurchaseDocuments ON PurchaseDocument_Account_ID = Account_ID 
AND PurchaseDocument_Edit_Status_Dimension_ID NOT IN ([{GetItemIDbyGuid(3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6)}][{-- Deleted--}], [{GetItemIDbyGuid(a1d3e17e-4dcf-4549-afd3-340ffd2aaed4)}][{-- In Edit--}])
AND PurchaseDocument_Status_Dimension_ID = [{GetItemIDbyGuid(b842f2c2-37a3-47c0-9c10-1fcedc7fb501)}][{-- Status Freigegeben--}]
AND PurchaseDocument_BOID IN ([{GetItemIDByGuid(342d83f4-b83c-4b0b-8815-5088b192b7e2)}][{--Invoice--}],
[{GetItemIDByGuid(2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5)}][{--Credit Note--}], [{GetItemIDByGuid(ac8b765d-575b-4ece-8582-4d6918bb1d90)}][{--Refund--}],
[{GetItemIDByGuid(c18189a0-dc77-4dbd-8ff9-fdd28de84c42)}][{--Payment--}])
");
			// Debit side mirrors the credit side, with the roles of the sales and purchase lists
			// swapped. For example, if only purchase document 42 changed, the credit side is empty
			// and the debit side contains just the account of document 42.
			addOr = false;
			if (cacheLists.GetAccountList().Count != 0)
			{
				sqlCreditLimitUpdate.Append(" WHERE  ( Account_ID IN ( ");
				sqlCreditLimitUpdate.Append(String.Join(", ", cacheLists.GetAccountList()));
				sqlCreditLimitUpdate.Append(") ");
				addOr = true;
			}
			if (cacheLists.GetPurchaseDocumentList().Count != 0)
			{
				if (!addOr)
				{
					sqlCreditLimitUpdate.Append(" WHERE ( ");
				}
				else
				{
					sqlCreditLimitUpdate.Append(" OR");
				}
				sqlCreditLimitUpdate.Append(" Account_ID IN ( SELECT PurchaseDocument_Account_ID FROM terpPurchaseDocuments WHERE PurchaseDocument_ID IN ( ");
				sqlCreditLimitUpdate.Append(String.Join(", ", cacheLists.GetPurchaseDocumentList()));
				sqlCreditLimitUpdate.Append("))) ");
				addOr = true;
				ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit update job is executing for {0} purchase document(s)", cacheLists.GetPurchaseDocumentList().Count);
			}
			else if (addOr)
			{
				sqlCreditLimitUpdate.Append(") ");
			}
			else if (cacheLists.GetSalesDocumentList().Count != 0)
			{
				sqlCreditLimitUpdate.Append("WHERE 1=0 ");
			}
			sqlCreditLimitUpdate.Append(" GROUP BY Account_ID) AS debitTbl ON creditTbl.Account_ID=debitTbl.Account_ID ");
			if (cacheLists.AreListsEmpty)
			{
				ts.TraceEvent(TraceEventType.Verbose, 1, "Credit limit update job is executing without id restrictions");
			}
			// Attaches any existing message of the credit and debit categories to each account.
			// The filter keeps accounts with a positive limit, and accounts with a zero limit only
			// when a message for that side already exists.
			sqlCreditLimitUpdate.Append("LEFT JOIN terpItemsMessages AS creditMessage ON creditMessage.ItemMessage_Item_ID = creditTbl.Account_ID ");
			sqlCreditLimitUpdate.Append("AND creditMessage.ItemMessage_Category_Dimension_ID = ").Append(base.Portal.GetItemIDbyGUID(AccountCreditLimitMessageUpdaterJob.CreditMessageCategory));
			sqlCreditLimitUpdate.Append(" LEFT JOIN terpItemsMessages AS debitMessage ON debitMessage.ItemMessage_Item_ID = debitTbl.Account_ID");
			sqlCreditLimitUpdate.Append(" AND debitMessage.ItemMessage_Category_Dimension_ID = ").Append(base.Portal.GetItemIDbyGUID(AccountCreditLimitMessageUpdaterJob.DebitMessageCategory));
			sqlCreditLimitUpdate.Append(" WHERE (creditLimit > 0)  OR (creditLimit = 0 AND creditMessage.ItemMessage_ID IS NOT NULL) ");
			sqlCreditLimitUpdate.Append("OR (debitLimit > 0)  OR (debitLimit = 0 AND debitMessage.ItemMessage_ID IS NOT NULL) ");


			// The query is passed through StartItem.ReplaceSQL, which receives the bracketed
			// [{...}] placeholders embedded in the text above.
			string sql = Portal.Application.StartItem.ReplaceSQL(sqlCreditLimitUpdate.ToString(), false, null, false);

			Table tbl = base.Portal.GetTable(sql);

			if (tbl.RowCount > 0)
			{
				ts.TraceEvent(TraceEventType.Information, 1, "Credit limit update job has found {0} account(s) to evaluate", tbl.RowCount);
				for (int rowIndex = 0; rowIndex < tbl.RowCount; rowIndex++)
				{
					// Each row is handled twice: once with totalSales against creditLimit and the
					// credit message id, and once with totalPurchases against the debit limit and
					// the debit message id.
					AccountLimitMessageUpdater creditMessageUpdater = new AccountLimitMessageUpdater(base.Portal);
					creditMessageUpdater.ChangeMessage(
							  Convert.ToInt64(tbl.GetValue(rowIndex, "Account_ID")),
							  Convert.ToDecimal(tbl.GetValue(rowIndex, "totalSales")),
							  Convert.ToDecimal(tbl.GetValue(rowIndex, "creditLimit")),
							  MessageType.SalesCreditLimit,
							  Convert.ToInt64(tbl.GetValue(rowIndex, "creditMessageID"))
					);
					creditMessageUpdater.ChangeMessage(
							  Convert.ToInt64(tbl.GetValue(rowIndex, "Account_ID")),
							  Convert.ToDecimal(tbl.GetValue(rowIndex, "totalPurchases")),
							  Convert.ToDecimal(tbl.GetValue(rowIndex, "debitlimit")),
							  MessageType.PurchaseCreditLimit,
							  Convert.ToInt64(tbl.GetValue(rowIndex, "debitMessageID"))
					);


					// Progress is posted on rows 0, 10, 20 and so on, shown 1-based as "Processing
					// account 1 from N", "11 from N".
					if (rowIndex % 10 == 0)
					{
						base.UpdateJob(String.Format("Processing account {0} from {1}", rowIndex + 1, tbl.RowCount), 0, 0, 0, 0, OblaTec.BW2Browser.JobEngine.JobNotificationIcon.ID.OK);
					}
				}
			}

			// Only an unrestricted pass counts as a full update; this starts the one-day wait
			// checked at the top.
			if (cacheLists.AreListsEmpty)
			{
				listener.LastUpdateForAllAccounts = DateTime.Now;
			}

			Reschedule();
		}

		/// <summary>
		/// Runs when the registry switch is off: it stops collecting changes, deletes all messages
		/// of both limit categories in one committed transaction, and completes without
		/// rescheduling, so the job stays inactive.
		/// </summary>
		private void DeactivateLimitRecalculation()
		{
			AccountCreditLimitMessageUpdaterListener.DisposeInstance(base.Portal);

			DeadlockTimeSeconds = 300;
			base.UpdateJob("Deleting credit limit messages...", 0, 0, 0, 0, OblaTec.BW2Browser.JobEngine.JobNotificationIcon.ID.OK);
			using (OblaTec.BW2Browser.Database.DBScript scriptMessages = base.Portal.CreateDBScript())
			{
				scriptMessages.AddCommitAllTransactionsOnExecute();
				scriptMessages.AddBeginTransaction();
				scriptMessages.Timeout = 300000;
				StringBuilder sqlSelectMessages = new StringBuilder();
				sqlSelectMessages.Append("SELECT ItemMessage_ID FROM terpItemsMessages WHERE ItemMessage_Category_Dimension_ID IN (");
				sqlSelectMessages.Append(base.Portal.GetItemIDbyGUID(DebitMessageCategory)).Append(",").Append(base.Portal.GetItemIDbyGUID(CreditMessageCategory)).Append(")");
				scriptMessages.AddDeleteItemsUnchecked(sqlSelectMessages.ToString(), base.Portal.GetItemIDbyGUID(ItemMessageGuid));
				scriptMessages.Execute();
			}
			ts.TraceEvent(TraceEventType.Information, 0, "Deactivating credit limit update job due to registry settings");
			base.UpdateJob("Job has been deactivated due to registry settings", 0, 0, 0, 0, OblaTec.BW2Browser.JobEngine.JobNotificationIcon.ID.OK);
			base.Status = ResultCode.Completed;
		}

		/// <summary>
		/// Leaves an existing reschedule request alone and otherwise asks the job engine to run
		/// again in 15 minutes.
		/// </summary>
		private void Reschedule()
		{
			if (!IsRescheduled)
			{
				RescheduleFromNow = new TimeSpan(0, 15, 0);
			}
		}
	}

	#endregion AccountCreditLimitMessageUpdaterJob
}
