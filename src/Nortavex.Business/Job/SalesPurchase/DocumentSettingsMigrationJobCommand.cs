/*
 * One-off migration job that turns report settings stored as columns on companies and accounts
 * into separate document-setting items, one per document type. It first loads a map from document
 * object ids to setting-type dimensions. It then handles companies, then accounts, that have no
 * settings rows yet. Each row gets its own transactional script, so a failing row is logged and
 * skipped without affecting others. Report codes whose document has no setting type in the map are
 * dropped.
 */
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using static Nortavex.Business.Constants.Sales.Objects;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using BaseConstants = Nortavex.Business.Constants;

namespace Nortavex.Business.Job.SalesPurchase
{
	public class DocumentSettingsMigrationJobCommand : JobCommandBase
	{
		private static readonly TraceSource ts = new TraceSource("Portal.Service.JobEngine");

		/// <summary>
		/// Keyed by document object id (Dimension_Custom1_Item_ID), with the setting-type dimension
		/// id as value. It is filled at the start of OnExecute and must be set before the mapping
		/// properties are read.
		/// </summary>
		Dictionary<long, long> documentToDocumentSettingTypeMapping;

		/// <summary>
		/// Report codes form the middle of column names, e.g. Sales_Offer gives
		/// Company_Sales_Offer_Report_ID. Sales_Abo appears twice, so the contract and versioned
		/// contract types both get their report from the same column.
		/// </summary>
		readonly (string, long)[] reportCodeToSalesDocumentBoidMapping = new (string, long)[]
		{
			("Sales_Offer", Quote.Id),
			("Sales_Order", Order.Id),
			("Sales_Abo", Constants.Sales.Objects.Contract.Id),
			("Sales_Abo", Constants.Sales.Objects.VersionedContract.Id),
			("Sales_DeliveryNote", DeliveryNote.Id),
			("Sales_CreditNote", CreditNote.Id),
			("Sales_Reminder", Reminder.Id),
			("Sales_RentalNote", Constants.CustomerServices.Objects.RentalNote.Id),
			("Sales_Invoice", Invoice.Id)
		};

		(string, long)[] ReportCodeToSalesDocumentTypeMappings => reportCodeToSalesDocumentBoidMapping
				.Where(x => documentToDocumentSettingTypeMapping.ContainsKey(x.Item2))
				.Select(x => (x.Item1, documentToDocumentSettingTypeMapping[x.Item2]))
				.ToArray();

		/// <summary>
		/// Purchase_RequestForQuotation has a company column but no account column, so accounts
		/// skip that code.
		/// </summary>
		readonly (string, long)[] reportCodeToPurchaseDocumentBoidMapping = new (string, long)[]
{
			("Purchase_Order", Constants.Purchase.Objects.Order.Id),
			("Purchase_Invoice", Constants.Purchase.Objects.Invoice.Id),
			("Purchase_RequestForQuotation", Constants.Purchase.Objects.RequestForQuotation.Id)
};

		(string, long)[] ReportCodeToPurchaseDocumentTypeMappings => reportCodeToPurchaseDocumentBoidMapping
				.Where(x => documentToDocumentSettingTypeMapping.ContainsKey(x.Item2))
				.Select(x => (x.Item1, documentToDocumentSettingTypeMapping[x.Item2]))
				.ToArray();

		/// <summary>
		/// Only invoices and credit notes copy the invoice delivery type column into their setting.
		/// </summary>
		static bool HasDeliveryType(string reportCode) =>
			"Sales_Invoice".Equals(reportCode) || "Sales_CreditNote".Equals(reportCode);

		public override void OnExecute()
		{
			try
			{
				// Must run first, because both mapping properties read this dictionary and would
				// throw on null.
				documentToDocumentSettingTypeMapping = LoadDocumentToDocumentSettingTypeMapping();

				UpdateJob("Migrating company data...", -1, -1, -1, 0, JobNotificationIcon.ID.OK);

				MigrateCompanyData();

				UpdateJob("Migrating account data...", -1, -1, -1, 1, JobNotificationIcon.ID.OK);

				MigrateAccountData();

				UpdateJob("Finished", -1, -1, -1, 100, JobNotificationIcon.ID.OK);
			}
			catch (Exception ex)
			{
				UpdateJob("Failed", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
				ts.Error(ex, "Failed to create geocoding requests during migration");
			}
		}

		Dictionary<long, long> LoadDocumentToDocumentSettingTypeMapping()
		{
			string sql = $@"SELECT Dimension_ID, Dimension_Custom1_Item_ID
FROM terpDimensions
WHERE Dimension_BOID IN ({DocumentSettingsType.Id}, {BaseConstants.Purchase.Objects.DocumentSettingsType.Id})";

			// ToDictionary throws if two setting types point at the same document id, which ends
			// the whole job in OnExecute's catch.
			return Portal.GetTable(sql).GetTableRows()
				.Select(r => (Id: r.AsInt64("Dimension_ID"), DocumentId: r.AsInt64("Dimension_Custom1_Item_ID")))
				.ToDictionary(x => x.DocumentId, x => x.Id);
		}

		private void MigrateCompanyData()
		{
			// NOT EXISTS limits the run to companies without document settings. A company whose
			// report columns were all zero gets no rows, so it is selected again on a rerun.
			string sql = @"SELECT [Company_ID]   
      ,[Company_Sales_Offer_Report_ID]
      ,[Company_Sales_Order_Report_ID]
      ,[Company_Sales_DeliveryNote_Report_ID]
      ,[Company_Sales_Invoice_Report_ID]
      ,[Company_Purchase_Offer_Report_ID]
      ,[Company_Purchase_Order_Report_ID]
      ,[Company_Purchase_DeliveryNote_Report_ID]
      ,[Company_Purchase_Invoice_Report_ID]
      ,[Company_Sales_Abo_Report_ID]
      ,[Company_Purchase_Abo_Report_ID]
      ,[Company_Sales_Reminder_Report_ID]
      ,[Company_Sales_CreditNote_Report_ID]
      ,[Company_Sales_Invoice_DepSlip_Report_ID]
      ,[Company_Sales_Reminder_DepSlip_Report_ID]
      ,[Company_InvoiceDeliveryType_Dimension_ID]
      ,[Company_Purchase_RequestForQuotation_Report_ID]
      ,[Company_Sales_RentalNote_Report_ID]
FROM terpCompanies 
WHERE NOT EXISTS (SELECT TOP 1 1 FROM terpCompaniesDocumentsSettings WHERE CompanyDocumentSetting_Company_ID = Company_ID)";

			var tb = Portal.GetTable(sql);

			for (var i = 0; i < tb.RowCount; i++)
			{
				var companySiteId = tb.GetValueAsInt64(i, "Company_ID");

				try
				{
					// One script per company: an exception before Execute leaves that company's
					// script unexecuted, is logged with the company's name, and the loop moves on.
					using (var dbs = Portal.CreateTransactionalDBScript())
					{
						foreach (var (reportCode, documentTypeId) in ReportCodeToSalesDocumentTypeMappings)
						{
							MigrateCompanySettings(dbs, tb, i, reportCode, documentTypeId, Constants.Organization.Objects.CompanySalesDocumentSetting.Guid);
						}

						foreach (var (reportCode, documentTypeId) in ReportCodeToPurchaseDocumentTypeMappings)
						{
							MigrateCompanySettings(dbs, tb, i, reportCode, documentTypeId, Constants.Organization.Objects.CompanyPurchaseDocumentSetting. Guid);
						}

						dbs.Execute();
					}
				}
				catch (Exception ex)
				{
					ts.Error(ex, $"Failed to migrate company [{Portal.Cache.GetItemTextMedium(companySiteId)}]");
				}
			}
		}

		void MigrateCompanySettings(DBScript dbs, Table tb, int i, string reportCode, long documentSettingTypeId, string settingGuid)
		{
			var reportColumn = $"Company_{reportCode}_Report_ID";

			// A code is skipped if its column is missing or its report id is zero. For companies,
			// a zero report means no item, even when a dep slip or delivery type is set.
			if (tb.Columns[reportColumn] && tb.GetValueAsInt64(i, reportColumn) != 0)
			{
                OblaTec.BW2Browser.BusinessObjects.BusinessItem item = null;

				try
				{
                    item = Portal.CreateItem(settingGuid);

					item.Properties["CompanyDocumentSetting_Company_ID"].Value = tb.GetValueAsInt64(i, "Company_ID");
					item.Properties["CompanyDocumentSetting_DocumentType_Dimension_ID"].Value = documentSettingTypeId;
					item.Properties["CompanyDocumentSetting_Report_ID"].Value = tb.GetValueAsInt64(i, reportColumn);

					// Only Sales_Invoice and Sales_Reminder have DepSlip columns in the query; for
					// every other code the Columns check is false.
					var depSlipColumn = $"Company_{reportCode}_DepSlip_Report_ID";

					if (tb.Columns[depSlipColumn] && tb.GetValueAsInt64(i, depSlipColumn) != 0)
					{
						item.Properties["CompanyDocumentSetting_DepSlip_Report_ID"].Value =
							tb.GetValueAsInt64(i, depSlipColumn);
					}

					if (HasDeliveryType(reportCode))
					{
						item.Properties["CompanyDocumentSetting_DeliveryType_Dimension_ID"].Value =
							tb.GetValueAsInt64(i, "Company_InvoiceDeliveryType_Dimension_ID");
					}

					// The item is saved into the caller's script, which runs once after every code
					// of the row.
					item.SaveAndCloseToDBScript(dbs);
				}
				finally
				{
					// Runs even when a property assignment throws; item is still null if
					// CreateItem itself threw.
					OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(item);
				}
			}
		}

		private void MigrateAccountData()
		{
			string sql = @"SELECT [Account_ID]
      ,[Account_Sales_Offer_Report_ID]
      ,[Account_Sales_Order_Report_ID]
      ,[Account_Sales_DeliveryNote_Report_ID]
      ,[Account_Sales_Invoice_Report_ID]
      ,[Account_Purchase_Offer_Report_ID]
      ,[Account_Purchase_Order_Report_ID]
      ,[Account_Purchase_DeliveryNote_Report_ID]
      ,[Account_Purchase_Invoice_Report_ID]
      ,[Account_Sales_Abo_Report_ID]
      ,[Account_Purchase_Abo_Report_ID]
      ,[Account_Sales_Reminder_Report_ID]
      ,[Account_Sales_CreditNote_Report_ID]
      ,[Account_Sales_Invoice_DepSlip_Report_ID]
      ,[Account_Sales_Reminder_DepSlip_Report_ID]
      ,[Account_Sales_RentalNote_Report_ID]
      ,[Account_InvoiceDeliveryType_Dimension_ID]
FROM terpAccounts 
WHERE NOT EXISTS (SELECT TOP 1 1 FROM terpAccountsDocumentsSettings WHERE AccountDocumentSetting_Account_ID = Account_ID)";

			var tb = Portal.GetTable(sql);

			for (var i = 0; i < tb.RowCount; i++)
			{
				var accountId = tb.GetValueAsInt64(i, "Account_ID");

				try
				{
					using (var dbs = Portal.CreateTransactionalDBScript())
					{
						foreach (var (reportCode, documentTypeId) in ReportCodeToSalesDocumentTypeMappings)
						{
							MigrateAccountSettings(dbs, tb, i, reportCode, documentTypeId, Constants.Accounts.Objects.AccountSalesDocumentSetting.Guid);
						}

						foreach (var (reportCode, documentTypeId) in ReportCodeToPurchaseDocumentTypeMappings)
						{
							MigrateAccountSettings(dbs, tb, i, reportCode, documentTypeId, Constants.Accounts.Objects.AccountPurchaseDocumentSetting.Guid);
						}

						dbs.Execute();
					}
				}
				catch (Exception ex)
				{
					ts.Error(ex, $"Failed to migrate company site [{Portal.Cache.GetItemTextMedium(accountId)}]");
				}

				// Progress is reported on rows 0, 10, 20 and so on, e.g. row 120 of 250 gives 100
				// * 120 / 250 = 48 percent. The check sits after the try, so failed rows are
				// counted too, and RowCount is at least 1 inside the loop, so the division never
				// has a zero divisor.
				if (i % 10 == 0)
				{
					// Each 10th site:
					UpdateJob($"Migrating account data... Processed {i} / {tb.RowCount} items", -1, -1, -1, (100 * i) / tb.RowCount, JobNotificationIcon.ID.OK);
				}
			}
		}

		void MigrateAccountSettings(DBScript dbs, Table tb, int i, string reportCode, long documentSettingTypeId, string settingGuid)
		{
			var reportColumn = $"Account_{reportCode}_Report_ID";

			if (!tb.Columns[reportColumn])
			{
				return;
			}

			var reportId = tb.GetValueAsInt64(i, reportColumn);
			var depSlipColumn = $"Account_{reportCode}_DepSlip_Report_ID";
			// A missing DepSlip column counts as zero, and the delivery type is read only for
			// invoice and credit note codes.
			var depSlipId = tb.Columns[depSlipColumn] ? tb.GetValueAsInt64(i, depSlipColumn) : 0;
			var deliveryType = HasDeliveryType(reportCode) ? tb.GetValueAsInt64(i, "Account_InvoiceDeliveryType_Dimension_ID") : 0;

			// Unlike companies, an account gets an item when any one of report, dep slip or
			// delivery type is nonzero. For example, an invoice with report 0 and delivery type 7
			// still produces an item that holds only the delivery type.
			if (reportId == 0 && depSlipId == 0 && deliveryType == 0)
			{
				return;
			}

			// CreateItem sits outside the try here, so if it throws there is no item to close.
			var item = Portal.CreateItem(settingGuid);

			try
			{
				item.Properties["AccountDocumentSetting_Account_ID"].Value = tb.GetValueAsInt64(i, "Account_ID");
				item.Properties["AccountDocumentSetting_DocumentType_Dimension_ID"].Value = documentSettingTypeId;

				if (reportId != 0)
				{
					item.Properties["AccountDocumentSetting_Report_ID"].Value = reportId;
				}

				if (depSlipId != 0)
				{
					item.Properties["AccountDocumentSetting_DepSlip_Report_ID"].Value = depSlipId;
				}

				if (deliveryType != 0)
				{
					item.Properties["AccountDocumentSetting_DeliveryType_Dimension_ID"].Value = deliveryType;
				}

				item.SaveAndCloseToDBScript(dbs);
			}
			finally
			{
				OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(item);
			}
		}
	}
}
