/*
 * Reads bank statement items, bank accounts, sales and purchase documents, payment order items,
 * financial documents and statements from the database, and turns each result row into the
 * structures the matching code works on. Public methods build SQL text, run it through the portal
 * and pass each row to a private Parse helper. Every document row, whatever query produced it,
 * goes through ParseDocumentData, which picks the DocumentData subtype from the BOID mapping and
 * the edit status from the sales or purchase status mapping. Sales and purchase tables share one
 * naming scheme, so most queries take a prefix, "Sales" or "Purchase", that forms names such as
 * terpSalesDocuments and SalesDocument_ID. The portal is the only instance state, queries holding
 * bracketed SQL templates must be expanded with ReplaceSQL before they run, and a row that fails
 * to parse stops the load instead of being skipped.
 */
using OblaTec.BW2Browser;
using static Nortavex.Business.Constants;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using static OblaTec.BW2Global.BW2GlobalModule;

namespace Nortavex.Business.Finance.Processing
{
    /// <summary>
    /// Holds no results between calls. Every method queries the portal again, and only Portal.Cache
    /// is used for lookups such as currencies, discount days and status texts.
    /// </summary>
    public class PrimeDataLoader : IDataLoader
    {
        /// <summary>
        /// Maps a document BOID to the DocumentData subtype created for it. Several
        /// clearing-generated BOIDs share one type, so the type alone does not identify the BOID;
        /// the BOID is also kept in the unique ID.
        /// </summary>
        private static readonly Dictionary<long, Type> DocumentBoidToDocumentDataTypeMapping = new Dictionary<long, Type>()
        {
            { Business.Constants.Purchase.Objects.Invoice.Id, typeof(CreditorInvoice) },
            { Business.Constants.Purchase.Objects.Payment.Id, typeof(CreditorPayment) },
            { Business.Constants.Purchase.Objects.Refund.Id, typeof(CreditorRefund) },
            { Business.Constants.Purchase.Objects.PaymentDraft.Id, typeof(CreditorPaymentDraft) },
            { Business.Constants.Purchase.Objects.CreditNote.Id, typeof(CreditorCreditNote) },
            { Business.Constants.Purchase.Objects.ExpenseReduction.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Purchase.Objects.AdditionalExpense.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Purchase.Objects.CreditorGainOnExchange.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Purchase.Objects.CreditorLossOnExchange.Id, typeof(ClearingGeneratedDocument) },

            { Business.Constants.Sales.Objects.Invoice.Id, typeof(DebtorInvoice) },
            { Business.Constants.Sales.Objects.Refund.Id, typeof(DebtorRefund) },
            { Business.Constants.Sales.Objects.Payment.Id, typeof(DebtorPayment) },
            { Business.Constants.Sales.Objects.CreditNote.Id, typeof(DebtorCreditNote) },
            { Business.Constants.Sales.Objects.ReductionOfRevenues.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Sales.Objects.AdditionalRevenue.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Sales.Objects.DebtorGainOnExchange.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Sales.Objects.DebtorLossOnExchange.Id, typeof(ClearingGeneratedDocument) },
            { Business.Constants.Sales.Objects.Reminder.Id, typeof(DebtorDunningNotice) }
        };

        /// <summary>
        /// Covers four purchase edit statuses, and closed maps to Final. Any other status ID,
        /// deleted included, is missing here, so GetDocumentEditStatus throws for it.
        /// </summary>
        private static readonly Dictionary<long, DocumentEditStatus> PurchaseDocumentEditStatusDimensionIdToDocumentEditStatusMapping = new Dictionary<long, DocumentEditStatus>()
        {
            {Constants.Purchase.Dimensions.EditStatusInProcess.Id, DocumentEditStatus.InProcess},
            {Constants.Purchase.Dimensions.EditStatusClosed.Id, DocumentEditStatus.Final},
            {Constants.Purchase.Dimensions.EditStatusChecking.Id, DocumentEditStatus.Checking},
            {Constants.Purchase.Dimensions.EditStatusReleased.Id, DocumentEditStatus.Released}
        };

        /// <summary>
        /// The sales counterpart of the purchase status map. The prefix passed to
        /// GetDocumentEditStatus decides which of the two maps is consulted, so a sales status ID
        /// is never looked up in the purchase map.
        /// </summary>
        private static readonly Dictionary<long, DocumentEditStatus> SalesDocumentEditStatusDimensionIdToDocumentEditStatusMapping = new Dictionary<long, DocumentEditStatus>()
        {
            {Constants.Sales.Dimensions.EditStatusInProcess.Id, DocumentEditStatus.InProcess},
            {Constants.Sales.Dimensions.EditStatusClosed.Id, DocumentEditStatus.Final},
            {Constants.Sales.Dimensions.EditStatusChecking.Id, DocumentEditStatus.Checking},
            {Constants.Sales.Dimensions.EditStatusReleased.Id, DocumentEditStatus.Released}
        };

        private static readonly TraceSource ts = new TraceSource("Business.Financials.Payments.ISO20022");     

        /// <summary>
        /// Turns a document BOID into an empty DocumentData of the mapped subtype. For example, the
        /// sales reminder BOID gives a DebtorDunningNotice. The caller fills every field
        /// afterwards.
        /// </summary>
        private DocumentData CreateDocumentByType(long boid)
        {
            Type ddType;
            if (!DocumentBoidToDocumentDataTypeMapping.TryGetValue(boid, out ddType))
            {
                throw new InvalidOperationException(string.Format("Cannot create a document for unknown boid [{0}]", boid));
            }

            // Activator.CreateInstance(Type) needs a public parameterless constructor, so every
            // type listed in the BOID mapping must have one. Each call returns a new instance.
            return (DocumentData)Activator.CreateInstance(ddType);
        }

        /// <summary>
        /// Set once by the constructor. It runs every query, expands SQL templates, supplies the
        /// cache lookups and identifies the current user.
        /// </summary>
        private OblaTec.BW2Browser.Portal Portal { get; }

        /// <summary>
        /// Deleted documents are excluded from every search that uses one of these restrictions,
        /// because GetDocumentEditStatus would throw on them.
        /// </summary>
        private readonly string salesDocumentRestriction = "[{SQLTemplate.SalesDocuments.WhereStatusDebtor}] AND [{SQLTemplate.SalesDocuments.WhereCompanyAllowDebtors}] AND SalesDocument_Edit_Status_Dimension_ID <> " + Constants.Sales.Dimensions.EditStatusDeleted.Id;

        /// <summary>
        /// Only the company template and the deleted-status exclusion apply to purchase documents.
        /// There is no status term comparable to the debtor-status template in the sales
        /// restriction.
        /// </summary>
        private readonly string purchaseDocumentRestriction = "[{SQLTemplate.PurchaseDocuments.WhereCompanyAllowCreditors}]  AND PurchaseDocument_Edit_Status_Dimension_ID <> " + Constants.Purchase.Dimensions.EditStatusDeleted.Id;

        /// <summary>
        /// The bracketed names are SQL templates expanded by ReplaceSQL; a query built from these
        /// strings must pass through it before being run.
        /// </summary>
        private readonly string financialDocumentRestiction = "[{SQLTemplate.FinancialDocuments.WhereCompanyAllowFinancials}] AND FinancialDocument_Status_Dimension_ID <> " + Constants.Finance.Dimensions.FinancialDocumentStatusInProcess.Id;

        /// <summary>
        /// Every loader call goes through the portal stored here, so one loader reads from one
        /// portal's database.
        /// </summary>
        public PrimeDataLoader(Portal portal)
        {
            Portal = portal;
        }

        /// <summary>
        /// Returns every item of one statement as either a batch item or an ordinary item. The list
        /// is built before returning, so a parse error is raised here, and a statement with no
        /// items gives an empty list.
        /// </summary>
        public IEnumerable<IFinancialStatementItem> LoadStatementRows(long financialStatementId)
        {
            // The correlated subquery looks up the BOID of the statement an item points to.
            // ParseStatementBatchItem needs it to build RelatedFinancialStatementUniqueId, and the
            // value is read only for batch rows.
            var sql = string.Format(@"SELECT * 
, (SELECT tBatchItemRelatedStatement.FinancialStatement_BOID
   FROM terpFinancialStatements tBatchItemRelatedStatement
   WHERE tBatchItemRelatedStatement.FinancialStatement_ID = FinancialStatementItem_Related_FinancialStatement_ID) AS Related_FinancialStatement_BOID
FROM terpFinancialStatements
JOIN terpFinancialStatementsItems ON FinancialStatement_ID = FinancialStatementItem_FinancialStatement_ID
JOIN terpBankAccounts ON BankAccount_ID = FinancialStatement_BankAccount_ID
WHERE FinancialStatement_ID = {0}", financialStatementId);

            // Batch items and ordinary items share the same table and are told apart by BOID, so
            // one statement can return both kinds.
            return Portal.GetTable(sql).GetTableRows().Select(r =>
            {
                if (Convert.ToInt64(r["FinancialStatementItem_BOID"]) == Constants.Finance.Objects.FinancialStatementBatchItem.Id)
                {
                    // The cast gives the lambda a common return type of IFinancialStatementItem
                    // for both branches.
                    return (IFinancialStatementItem)ParseStatementBatchItem(r);
                }

                // ParseStatementItem also parses the joined bank account, which throws when that
                // account has no financial account.
                return ParseStatementItem(r);
            }).ToList();
        }

        /// <summary>
        /// Finds items in any statement whose related-statement column points at the given
        /// statement. The same statement, bank account and subquery columns are selected as in
        /// LoadStatementRows, so ParseStatementBatchItem can read every column it needs.
        /// </summary>
        public IEnumerable<FinancialStatementBatchItem> LoadReferencingFinancialStatementBatchItems(long financialStatementId)
        {
            var sql = string.Format(@"SELECT * 
, (SELECT tBatchItemRelatedStatement.FinancialStatement_BOID
   FROM terpFinancialStatements tBatchItemRelatedStatement
   WHERE tBatchItemRelatedStatement.FinancialStatement_ID = FinancialStatementItem_Related_FinancialStatement_ID) AS Related_FinancialStatement_BOID
FROM terpFinancialStatements
JOIN terpFinancialStatementsItems ON FinancialStatement_ID = FinancialStatementItem_FinancialStatement_ID
JOIN terpBankAccounts ON BankAccount_ID = FinancialStatement_BankAccount_ID
WHERE FinancialStatementItem_Related_FinancialStatement_ID = {0}", financialStatementId);

            // ToList runs the query and the parsing at once, so the exception for a non-batch row
            // comes from this call and not from a later enumeration.
            return Portal.GetTable(sql).GetTableRows().Select(r =>
            {
                if (Convert.ToInt64(r["FinancialStatementItem_BOID"]) == Constants.Finance.Objects.FinancialStatementBatchItem.Id)
                {
                    return ParseStatementBatchItem(r);
                }

                // Any non-batch row referencing a statement is treated as corrupt data and aborts
                // the whole load.
                throw new InvalidOperationException("Only batch items can reference financial statements");
            }).ToList();
        }

        /// <summary>
        /// Loads one statement item as an ordinary item. This query has no
        /// Related_FinancialStatement_BOID column, so it could not be parsed as a batch item.
        /// </summary>
        public FinancialStatementItem LoadStatementRow(long financialStatementItemId)
        {
            var sql = string.Format(@"SELECT * 
FROM terpFinancialStatements
JOIN terpFinancialStatementsItems ON FinancialStatement_ID = FinancialStatementItem_FinancialStatement_ID
JOIN terpBankAccounts ON BankAccount_ID = FinancialStatement_BankAccount_ID
WHERE FinancialStatementItem_ID = {0}", financialStatementItemId);

            // Single throws when the item ID is unknown, rather than returning null.
            return Portal.GetTable(sql).GetTableRows().Select(r =>
            {
                return ParseStatementItem(r);
            }).Single();
        }

        /// <summary>
        /// Selects exactly the BankAccount columns that ParseBankAccount reads. A new field read
        /// there must also be added here and in both payment order item queries, which select the
        /// same list.
        /// </summary>
        public BankAccount LoadBankAccount(long bankAccountId)
        {
            var sql = string.Format(@"SELECT BankAccount_ID, BankAccount_Company_ID, BankAccount_CompanySite_ID, BankAccount_FinancialAccount_ID
, BankAccount_ChargeProcessingMode, BankAccount_IBAN, BankAccount_BookingDateProcessingMode
FROM terpBankAccounts
WHERE BankAccount_ID = {0}", bankAccountId);

            // Single throws both for an unknown ID and for more than one row, and ParseBankAccount
            // throws when the account has no financial account.
            return ParseBankAccount(Portal.GetTable(sql).GetTableRows().Single());
        }

        /// <summary>
        /// Reads the statement, item and bank account columns of one joined row. The counterparty
        /// columns fill either the debtor or the creditor fields, depending on the credit or debit
        /// code.
        /// </summary>
        private FinancialStatementItem ParseStatementItem(ITableRow row)
        {
            // The item and its statement are both identified by an ID and BOID pair, so later code
            // can tell the two object types apart.
            FinancialStatementItem item = new FinancialStatementItem
            {
                UniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatementItem_ID"]), Convert.ToInt64(row["FinancialStatementItem_BOID"])),
                FinancialStatementUniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatement_ID"]), Convert.ToInt64(row["FinancialStatement_BOID"]))
            };

            item.UniqId = Convert.ToString(row["FinancialStatementItem_EndToEndId"]);
            // The stored integer is cast to the enum without a range check, so an unknown value
            // becomes an undefined enum value instead of failing.
            item.Status = (FinancialStatementItemStatus)Convert.ToInt32(row["FinancialStatementItem_Status"]);            
            item.BankAccount = ParseBankAccount(row);
            // Two currencies are kept: the item currency as account currency and the transaction
            // currency. They are linked by the rate read next, and each has its own amount below.
            item.AccountCurrencyId = Convert.ToInt64(row["FinancialStatementItem_Currency_ID"]);
            item.TransactionCurrencyId = Convert.ToInt64(row["FinancialStatementItem_Transaction_Currency_ID"]);
            item.ExchangeRate = Convert.ToDecimal(row["FinancialStatementItem_Transaction_CurrencyRate"]);
            item.AccountCurrencyAmount = Convert.ToDecimal(row["FinancialStatementItem_AmountBAC"]);
            item.Amount = Convert.ToDecimal(row["FinancialStatementItem_Amount"]);
            item.BankTransactionCode = Convert.ToString(row["FinancialStatementItem_TransactionCode"]);
            item.BookingDate = Convert.ToDateTime(row["FinancialStatementItem_BookingDate"]);
            item.ValueDate = Convert.ToDateTime(row["FinancialStatementItem_ValueDate"]);

            // On a credit the counterparty is stored as debtor and on a debit as creditor. The
            // other pair of name and address fields is not set here.
            if ((FinancialStatementCreditDebitCode)Convert.ToInt32(row["FinancialStatementItem_CreditDebitType"]) == FinancialStatementCreditDebitCode.Credit)
            {
                item.TransactionType = BankTransactionType.Credit;
                item.DebtorName = Convert.ToString(row["FinancialStatementItem_CounterpartyName"]);
                item.DebtorAddress = Convert.ToString(row["FinancialStatementItem_CounterpartyAddress"]);
            }
            else
            {
                item.TransactionType = BankTransactionType.Debit;
                item.CreditorName = Convert.ToString(row["FinancialStatementItem_CounterpartyName"]);
                item.CreditorAddress = Convert.ToString(row["FinancialStatementItem_CounterpartyAddress"]);
            }

            item.CreditorReferenceInformation = Convert.ToString(row["FinancialStatementItem_ReferenceId"]);
            // The integer is narrowed to byte before it becomes the reference type enum.
            item.CreditorReferenceInformationType = (CreditorReferenceType)(byte)Convert.ToInt32(row["FinancialStatementItem_ReferenceIdType"]);
            item.UnstructuredCreditorReferenceInformation = Convert.ToString(row["FinancialStatementItem_ReferenceInformation"]);
            item.AdditionalCreditorReferenceInformation = Convert.ToString(row["FinancialStatementItem_AdditionalReferenceInformation"]);
            return item;            
        }

        /// <summary>
        /// Needs the Related_FinancialStatement_BOID column, which only the two multi-row statement
        /// queries select. A row from LoadStatementRow therefore cannot be parsed here.
        /// </summary>
        private FinancialStatementBatchItem ParseStatementBatchItem(ITableRow row)
        {
            return new FinancialStatementBatchItem
            {
                UniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatementItem_ID"]), Convert.ToInt64(row["FinancialStatementItem_BOID"])),
                FinancialStatementUniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatement_ID"]), Convert.ToInt64(row["FinancialStatement_BOID"])),
                RelatedFinancialStatementUniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatementItem_Related_FinancialStatement_ID"]), Convert.ToInt64(row["Related_FinancialStatement_BOID"])),
                MessageId = Convert.ToString(row["FinancialStatementItem_Related_MessageId"]),
                NumberOfTransactions = Convert.ToInt32(row["FinancialStatementItem_NumberOfTransactions"]),
                BankAccount = ParseBankAccount(row)
            };
        }

        /// <summary>
        /// Shared by rows from the bank account query, the statement queries and the payment order
        /// item queries. All of them must select the same seven BankAccount columns under the same
        /// names.
        /// </summary>
        private BankAccount ParseBankAccount(ITableRow row)
        {
            long bankAccountId = Convert.ToInt64(row["BankAccount_ID"]);
            string iban = Convert.ToString(row["BankAccount_IBAN"]);
            long financialAccountId = Convert.ToInt64(row["BankAccount_FinancialAccount_ID"]);
            // A bank account without a financial account cannot be booked against, so parsing
            // fails instead of returning an account with a zero ID.
            if (financialAccountId == 0)
            {
                throw new InvalidOperationException(string.Format("Bank account [{0}], id [{1}] has no financial account", iban, bankAccountId));
            }

            // The currency is not a column of the row. It is looked up in the portal cache as the
            // currency of the linked financial account, which is why a zero financial account ID
            // is rejected above.
            return new BankAccount
            {
                Id = bankAccountId,
                CompanyId = Convert.ToInt64(row["BankAccount_Company_ID"]),
                CompanySiteId = Convert.ToInt64(row["BankAccount_CompanySite_ID"]),
                FinancialAccountId = financialAccountId,
                CurrencyId = Portal.Cache.GetItemID(financialAccountId, "[{FinancialAccount_Currency_ID}]"),         
                ChargeProcessingMode = (ChargeProcessingMode)Convert.ToInt32(row["BankAccount_ChargeProcessingMode"]),
                BookingDateProcessingMode = (BookingDateProcessingMode)Convert.ToInt32(row["BankAccount_BookingDateProcessingMode"]),
                Iban = iban
            };
        }

        /// <summary>
        /// Returns null when neither the sales nor the purchase table has exactly one row with this
        /// ID.
        /// </summary>
        public DocumentData LoadDocumentData(long documentId)
        {
            // Sales is tried first; the purchase table is read only when no single sales row has
            // this ID, so an ID present in both always resolves to the sales document.
            var documentData = LoadDocumentData("Sales", documentId);
            return documentData ?? LoadDocumentData("Purchase", documentId);
        }

        /// <summary>
        /// The prefix fills the table name, the ID column and the relation column of the EXISTS
        /// test; for example, "Sales" gives terpSalesDocuments, SalesDocument_ID and
        /// FinancialStatementItemRelation_SalesDocument_ID. No status restriction is added, so the
        /// row's edit status still goes through the mapping check in ParseDocumentData.
        /// </summary>
        private DocumentData LoadDocumentData(string prefix, long documentId)
        {
            // This query holds no bracketed templates and so runs without ReplaceSQL. The CASE
            // EXISTS column is selected because ParseDocumentData reads it.
            var t = Portal.GetTable(string.Format(@"SELECT terp{0}Documents.*
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_{1}Document_ID = {2}Document_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terp{3}Documents
WHERE {4}Document_ID = {5}", prefix, prefix, prefix, prefix, prefix, documentId));
            // Zero rows and duplicate rows are both treated as not found, which lets the public
            // overload fall through to the purchase table.
            if (t == null || t.RowCount != 1) return null;

            // Row index 0 is the only row once the count check has passed.
            return ParseDocumentData(prefix, t, 0);
        }

        /// <summary>
        /// The row must come from a query that also selects FinancialStatementItemRelationExists,
        /// since it is read below; every query here adds it through the same CASE EXISTS column.
        /// </summary>
        private DocumentData ParseDocumentData(string prefix, OblaTec.BW2Browser.Tools.Table t, int row)
        {
            // The BOID is read first because it decides which DocumentData subtype is created. It
            // is read again for the unique ID.
            long boid = t.GetValueAsInt64(row, prefix + "Document_BOID");
            // A BOID missing from the type mapping throws, so a query whose restriction admits
            // another document type fails the whole load rather than skipping the row.
            DocumentData documentData = CreateDocumentByType(boid);
            // The unique ID pairs the row ID with its BOID. Several clearing-generated BOIDs share
            // one subtype, so the BOID is the only record of which one it was.
            documentData.SetUniqueId(new ItemUniqueId(t.GetValueAsInt64(row, prefix + "Document_ID"), t.GetValueAsInt64(row, prefix + "Document_BOID")));
            documentData.DocumentNumber = t.GetValueAsString(row, prefix + "Document_Number");
            documentData.DocumentDate = t.GetValueAsDateTime(row, prefix + "Document_Date");
            documentData.BankAccountId = t.GetValueAsInt64(row, prefix + "Document_BankAccount_ID");
            documentData.CompanyId = t.GetValueAsInt64(row, prefix + "Document_Company_ID");
            documentData.CompanySiteId = t.GetValueAsInt64(row, prefix + "Document_CompanySite_ID");
            documentData.AccountId = t.GetValueAsInt64(row, prefix + "Document_Account_ID");
            documentData.AccountContactId = t.GetValueAsInt64(row, prefix + "Document_AccountContact_ID");
            documentData.FinancialAccountId = t.GetValueAsInt64(row, prefix + "Document_FinancialAccount_ID");
            documentData.ProjectId = t.GetValueAsInt64(row, prefix + "Document_Project_ID");
            documentData.PersonnelId = t.GetValueAsInt64(row, prefix + "Document_Personnel_ID");
            documentData.LanguageId = t.GetValueAsInt64(row, prefix + "Document_Language_Dimension_ID");
            // Both relation GUIDs are copied as stored. The FindRelated queries later match other
            // documents on DebtorRelationGuid.
            documentData.DebtorRelationGuid = t.GetValueAsString(row, prefix + "Document_DebtorRelationGuid");
            documentData.RelationGuid = t.GetValueAsString(row, prefix + "Document_RelationGuid");
            documentData.CurrencyId = t.GetValueAsInt64(row, prefix + "Document_Currency_ID");
            documentData.CompanyCurrencyId = t.GetValueAsInt64(row, prefix + "Document_CC_Currency_ID");
            documentData.CurrencyRate = t.GetValueAsDecimal(row, prefix + "Document_CurrencyRate");
            documentData.Amount = t.GetValueAsDecimal(row, prefix + "Document_AmountTotal");
            // This is a direct cast rather than a GetValueAs call, so a database null in the
            // clearing date throws here.
            documentData.ClearingDate = (DateTime)t.GetValue(row, prefix + "Document_DateClearing");
            // The raw dimension ID is kept until the prefix-specific mapping turns it into a
            // DocumentEditStatus.
            long editStatusId = t.GetValueAsInt64(row, prefix + "Document_Edit_Status_Dimension_ID");
            // Edit statuses outside the mapped four, such as deleted, throw, so document queries
            // must exclude them beforehand.
            documentData.DocumentStatus = GetDocumentEditStatus(prefix, documentData.DocumentNumber, editStatusId);
            // The CASE EXISTS column is 1 when any statement item relation references this
            // document, and 0 otherwise.
            documentData.HasFinancialStatementItemRelation = t.GetValueAsBoolean(row, "FinancialStatementItemRelationExists");

            // The column names below are fixed to the purchase table. CreditorInvoice is created
            // only for the purchase invoice BOID, so the row always comes from
            // terpPurchaseDocuments.
            var creditorInvoice = documentData as CreditorInvoice;
            if (creditorInvoice != null)
            {
                creditorInvoice.CashDiscountFinancialAccountId = t.GetValueAsInt64(row, "PurchaseDocument_CashDiscount_FinancialAccount_ID");
                creditorInvoice.CashDiscount = t.GetValueAsDecimal(row, "PurchaseDocument_CashDiscount");
                long paymentConditionId = t.GetValueAsInt64(row, "PurchaseDocument_PaymentCondition_ID");
                int cashDiscountDays;
                // The discount days come as text from the cached payment condition and are parsed
                // as an integer.
                if (!Int32.TryParse(Portal.Cache.GetItemText(paymentConditionId, "[{PaymentCondition_DiscountDays}]"), out cashDiscountDays))
                {
                    throw new InvalidOperationException(string.Format("Failed to convert PaymentCondition_DiscountDays to an integer value for payment conditions [{0}]", paymentConditionId));
                }
                // Example: a document dated 1 March with 14 discount days gives a discount valid
                // until 15 March. Non-numeric discount days throw instead of defaulting to zero.
                creditorInvoice.CashDiscountValidUntilDate = creditorInvoice.DocumentDate.AddDays(cashDiscountDays);
            }

            // Any document type that implements IPaymentOrderItemDocument also gets its payment
            // order ID, read from the prefixed document column.
            var paymentOrderDocument = documentData as IPaymentOrderItemDocument;
            if (paymentOrderDocument != null)
            {
                paymentOrderDocument.PaymentOrderId = t.GetValueAsInt64(row, prefix + "Document_PaymentOrder_ID");
            }

            return documentData;
        }

        /// <summary>
        /// Returns the mapped status for the side given by the prefix. For any unmapped ID it
        /// throws with the status text from the cache, so the message names the status instead of
        /// its number.
        /// </summary>
        private DocumentEditStatus GetDocumentEditStatus(string prefix, string documentNumber, long editStatusId)
        {

            // Any prefix other than "Purchase", compared case-insensitively, uses the sales
            // mapping.
            if ("purchase".Equals(prefix, StringComparison.InvariantCultureIgnoreCase))
            {
                if (PurchaseDocumentEditStatusDimensionIdToDocumentEditStatusMapping.ContainsKey(editStatusId))
                {
                    return PurchaseDocumentEditStatusDimensionIdToDocumentEditStatusMapping[editStatusId];
                }
            }
            else
            {
                if (SalesDocumentEditStatusDimensionIdToDocumentEditStatusMapping.ContainsKey(editStatusId))
                {
                    return SalesDocumentEditStatusDimensionIdToDocumentEditStatusMapping[editStatusId];
                }
            }

            throw new InvalidOperationException("Can not match document [" + documentNumber + "]. Matching is not supported for edit status [" + Portal.Cache.GetItemTextMedium(editStatusId) + "]");
        }

        /// <summary>
        /// Finds documents of one table that share the invoice's relation GUID, excluding the
        /// invoice itself. The caller's restriction is wrapped in parentheses, and the optional
        /// BOID and amount filters are appended with AND.
        /// </summary>
        private IEnumerable<DocumentData> FindRelatedDocuments(string prefix, string restiction, long invoiceId, string DebtorRelationGuid, long? relatedDocumentBoId = null, decimal? amount = null)
        {
            var query = string.Format(@"SELECT * 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_{0}Document_ID = {1}Document_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terp{2}Documents
WHERE {3}Document_DebtorRelationGuid = {4}
AND {5}Document_ID <> {6}
AND ({7}) ", prefix, prefix, prefix, prefix, CDBStr(DebtorRelationGuid), prefix, invoiceId, restiction);

            // Without a BOID filter every BOID admitted by the restriction is returned, and each
            // must exist in the type mapping.
            if (relatedDocumentBoId.HasValue)
            {
                query += string.Concat(" AND ", prefix, "Document_BOID = ", relatedDocumentBoId.Value);
            }

            if (amount.HasValue)
            {
                // Example: an amount of 125.50 is appended as "125.50" in the invariant culture,
                // so the decimal separator is a dot whatever the current culture is.
                query += string.Concat(" AND ", prefix, "Document_AmountTotal = ", amount.Value.ToString(System.Globalization.CultureInfo.InvariantCulture));
            }

            // LoadDocumentsByQuery expands the restriction templates before running the query.
            return LoadDocumentsByQuery(prefix, query);
        }

        /// <summary>
        /// Expands templates, runs the query and parses every row in table order. A null or empty
        /// table gives an empty sequence, and a row that fails to parse throws out of the whole
        /// call.
        /// </summary>
        private IEnumerable<DocumentData> LoadDocumentsByQuery(string prefix, string sql)
        {
            sql = Portal.Application.StartItem.ReplaceSQL(sql);
            var t = Portal.GetTable(sql);
            if (t == null || t.RowCount == 0)
            {
                return Enumerable.Empty<DocumentData>();
            }

            var results = new List<DocumentData>();
            // The bound RowCount - 1 with <= visits the same rows as < RowCount.
            for (int i = 0; i <= t.RowCount - 1; i++)
            {
                results.Add(ParseDocumentData(prefix, t, i));
            }

            return results;
        }

        /// <summary>
        /// Searches sales and purchase documents whose account matches the counterparty name by
        /// full-text search and which use the given bank account and currency. The transaction
        /// direction decides which document types are candidates.
        /// </summary>
        public IEnumerable<DocumentData> FindDocumentsByCounterPartyName(string counterPartyName, long bankAccountId, long currencyId, BankTransactionType transactionType)
        {
            // The name is normalised first; if nothing searchable remains, no query is run.
            counterPartyName = new CounterPartyNameHelper().GetSearchString(counterPartyName);
            if (string.IsNullOrEmpty(counterPartyName))
            {
                return Enumerable.Empty<DocumentData>();
            }

            long[] documentIds = null;
            // Credits are money in, so they match sales invoices and payments and purchase credit
            // notes and refunds; debits match the mirror-image set. The same BOID list is applied
            // to both tables, and each table keeps only its own BOIDs.
            if (transactionType == BankTransactionType.Credit)
            {
                documentIds = new[] { Constants.Sales.Objects.Invoice.Id, Constants.Sales.Objects.Payment.Id, Constants.Purchase.Objects.CreditNote.Id, Constants.Purchase.Objects.Refund.Id };
            }
            else
            {
                documentIds = new[] { Constants.Sales.Objects.Refund.Id, Constants.Sales.Objects.CreditNote.Id, Constants.Purchase.Objects.Invoice.Id, Constants.Purchase.Objects.Payment.Id };
            }
            // Example for a credit: the sales table keeps only invoices and payments, because the
            // purchase BOIDs in the IN list match no sales rows, and the purchase table keeps only
            // credit notes and refunds.
            var salesFindResult = FindDocumentsByCounterPartyName(counterPartyName, bankAccountId, currencyId, "Sales", salesDocumentRestriction + " AND SalesDocument_BOID IN (" + string.Join(", ", documentIds) + ")");
            var purchaseFindResult = FindDocumentsByCounterPartyName(counterPartyName, bankAccountId, currencyId, "Purchase", purchaseDocumentRestriction + " AND PurchaseDocument_BOID IN (" + string.Join(", ", documentIds) + ")");

            // Union removes duplicates by the document's equality, then the result is
            // materialised.
            return salesFindResult.Union(purchaseFindResult).ToList();
        }

        /// <summary>
        /// Builds one table's search. The full-text SQL comes from the container's IFullTextSearch
        /// for the accounts group and the prefixed account column, and it is spliced into the WHERE
        /// clause as text.
        /// </summary>
        private IEnumerable<DocumentData> FindDocumentsByCounterPartyName(string counterPartyName, long bankAccountId, long currencyId, string prefix, string restrictions)
        {
            string fullTextSearchTemplate = "(" + ContainerFactory.GetItem<IFullTextSearch>().GetFulltextSearchSQL(counterPartyName, Constants.Accounts.Groups.Accounts.Id, prefix + "Document_Account_ID") + ")";
            // At most 100 documents per table are returned, the most recent first, so a very
            // common name can miss older documents.
            var sql = string.Format(@"SELECT TOP 100 terp{0}Documents.* 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_{1}Document_ID = {2}Document_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terp{3}Documents
WHERE {4}
AND {5}Document_BankAccount_ID = {6}
AND {7}Document_Currency_ID = {8}
AND ({9})
ORDER BY {10}Document_Date DESC", prefix, prefix, prefix, prefix, fullTextSearchTemplate, prefix, bankAccountId, prefix, currencyId, restrictions, prefix);

            // The restrictions passed in hold bracketed templates, so the query must be expanded
            // before it is run.
            sql = Portal.Application.StartItem.ReplaceSQL(sql);
            var t = Portal.GetTable(sql);
            if (t.RowCount == 0)
            {
                return Enumerable.Empty<DocumentData>();
            }

            // The capacity is only a hint; the list still grows to hold every row.
            var documentDatas = new List<DocumentData>(t.RowCount - 1);
            // Rows arrive newest first because of the ORDER BY, and that order is kept in the
            // result.
            for (var rowIndex = 0; rowIndex < t.RowCount; rowIndex++)
            {
                documentDatas.Add(ParseDocumentData(prefix, t, rowIndex));
            }

            return documentDatas;
        }

        /// <summary>
        /// Looks the document up in the purchase payment order tables, with purchase documents
        /// restricted as elsewhere.
        /// </summary>
        public PaymentOrderItem FindRelatedCreditorPaymentOrderItemData(long documentId, string documentNumber, DateTime instructionDate)
        {
            return FindRelatedPaymentOrderItemData(documentId, documentNumber, instructionDate, "Purchase", purchaseDocumentRestriction);
        }

        /// <summary>
        /// Looks the document up in the sales payment order tables, with sales documents restricted
        /// as elsewhere.
        /// </summary>
        public PaymentOrderItem FindRelatedDebtorPaymentOrderItemData(long documentId, string documentNumber, DateTime instructionDate)
        {
            return FindRelatedPaymentOrderItemData(documentId, documentNumber, instructionDate, "Sales", salesDocumentRestriction);
        }

        /// <summary>
        /// Picks the one payment order item of a document that a bank instruction refers to. In
        /// order, it returns null when there are no items, throws when several are open, prefers a
        /// single item on the instruction day, then takes the open item, then takes a lone item of
        /// any status, and otherwise throws.
        /// </summary>
        private PaymentOrderItem FindRelatedPaymentOrderItemData(long documentId, string documentNumber, DateTime instructionDate, string prefix, string restrictions)
        {
            // The LEFT JOINs keep an item row even when its order, document or bank account row is
            // missing. The restriction is appended with AND and so filters on the joined
            // document's columns.
            string query = string.Format(
                @"SELECT {0}PaymentOrderItem_ID, 
{1}PaymentOrderItem_PaymentOrder_ID, 
{2}PaymentOrderItem_{3}Document_ID, 
{4}PaymentOrderItem_Status, 
{5}PaymentOrderItem_CurrencyRate, 
{6}PaymentOrderItem_PaymentDate, 
{7}PaymentOrderItem_Amount, 
{8}PaymentOrderItem_InstructionDate,
{9}Document_Currency_ID,
{10}Document_Number,
PaymentOrder_BankAccount_ID,
BankAccount_ID, BankAccount_Company_ID, BankAccount_CompanySite_ID, BankAccount_FinancialAccount_ID,
BankAccount_ChargeProcessingMode, BankAccount_IBAN, BankAccount_BookingDateProcessingMode
FROM terp{11}PaymentOrdersItems  
LEFT JOIN terpPaymentOrders ON {12}PaymentOrderItem_PaymentOrder_ID = PaymentOrder_ID
LEFT JOIN terp{13}Documents ON {14}Document_ID = {15}PaymentOrderItem_{16}Document_ID
LEFT JOIN terpBankAccounts ON BankAccount_ID = PaymentOrder_BankAccount_ID
WHERE {17}PaymentOrderItem_{18}Document_ID = {19}
AND {20}",
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 prefix,
                 documentId,
                 restrictions);

            // The second argument of ReplaceSQL is passed here as true, unlike the
            // StartItem.ReplaceSQL calls used elsewhere.
            query = Portal.ReplaceSQL(query, true);

            // Every item is parsed before any choice is made, so a parse failure in any item, such
            // as a bank account without a financial account, throws even when another item would
            // have been chosen.
            var items =
                Portal.GetTable(query)
                    .GetTableRows()
                    .Select(r => ParsePaymentOrderItem(r, prefix))
                    .ToList();

            // A document with no payment order items gives null, not an exception.
            if (!items.Any())
            {
                return null;
            }

            // These three statuses are the open ones, the same set that
            // GetUnconfirmedPaymentOrderLineIds treats as unconfirmed.
            var statuses = items.Where(i => i.Status == PaymentOrderItemStatus.Failed
                || i.Status == PaymentOrderItemStatus.Processing
                || i.Status == PaymentOrderItemStatus.Successful).ToList();

            // More than one open item for the same document is an error, not a choice, because the
            // caller could not tell which payment the bank booked.
            if (statuses.Count() > 1)
            {
                throw new InvalidOperationException(string.Format("[{0}] open payment order items for document [{1}]", statuses.Count(), documentNumber));
            }

            // Instruction dates are stored as dates only by ParsePaymentOrderItem, so the
            // comparison drops the time of day from the argument too. A single item on the
            // requested day wins even when it is not open.
            var sameDayItems = items.Where(i => i.InstructionDate == instructionDate.Date).ToList();
            // Example: one SuccessfulAndConfirmed item on 2 May and one Processing item on 3 May,
            // with an instruction time of 2 May 14:00, return the confirmed item. With an
            // instruction date of 4 May, the Processing item is returned instead.
            if (sameDayItems.Count() == 1)
            {
                return sameDayItems.Single();
            }

            // Without a unique same-day item, the open item is used; if there is none, a lone item
            // of any status is accepted. For example, one accepted item and no open one returns
            // that accepted item.
            var paymentItem = statuses.FirstOrDefault();
            // Reached with no open item. A lone item is accepted whatever its status, but two or
            // more non-open items lead to the exception below.
            if (paymentItem == null && items.Count() == 1)
            {
                paymentItem = items.First();
            }

            if (paymentItem == null)
            {
                throw new InvalidOperationException("Can not find suitable payment order for document [" + documentNumber + "]");
            }

            // Several items on the requested day reach this point only when an open one was
            // picked, so the result carries a warning rather than failing.
            if (sameDayItems.Count() > 1)
            {
                // The warning is added to the returned item's Warnings list, so the caller sees it
                // only if it reads that list.
                var msg = new LocalizableMessage("MultiplePaymentOrdersForOneDocument", "Document [{documentNumber}] have more than one payment order in one day! Assuming the open one");
                msg.SetString("documentNumber", documentNumber);
                paymentItem.Warnings.Add(LocalizableMessageTranslator.Translate(msg));
            }
            return paymentItem;
        }

        /// <summary>
        /// Column names are built from the prefix; for "Purchase" the document column is
        /// PurchasePaymentOrderItem_PurchaseDocument_ID. Both dates are cut to the day, which the
        /// same-day comparison in FindRelatedPaymentOrderItemData relies on.
        /// </summary>
        private PaymentOrderItem ParsePaymentOrderItem(ITableRow row, string prefix)
        {
            return new PaymentOrderItem
            {
                Id = Convert.ToInt64(row[prefix + "PaymentOrderItem_ID"]),
                PaymentOrderId = Convert.ToInt64(row[prefix + "PaymentOrderItem_PaymentOrder_ID"]),
                DocumentId = Convert.ToInt64(row[prefix + "PaymentOrderItem_" + prefix + "Document_ID"]),
                DocumentNumber = Convert.ToString(row[prefix + "Document_Number"]),
                Status = (PaymentOrderItemStatus)Convert.ToInt32(row[prefix + "PaymentOrderItem_Status"]),
                CurrencyId = Convert.ToInt64(row[prefix + "Document_Currency_ID"]),
                CurrencyRate = Convert.ToDecimal(row[prefix + "PaymentOrderItem_CurrencyRate"]),
                PaymentDate = Convert.ToDateTime(row[prefix + "PaymentOrderItem_PaymentDate"]).Date,
                InstructionDate = Convert.ToDateTime(row[prefix + "PaymentOrderItem_InstructionDate"]).Date,
                Amount = Convert.ToDecimal(row[prefix + "PaymentOrderItem_Amount"]),
                BankAccountId = Convert.ToInt64(row["PaymentOrder_BankAccount_ID"]),
                BankAccount = ParseBankAccount(row)
            };
        }
        
        /// <summary>
        /// Returns the IDs of items with any of the given statuses for one payment order, from both
        /// the sales and the purchase item tables. An order with no matching items gives an empty
        /// list.
        /// </summary>
        private IEnumerable<long> GetPaymentOrderLineIdsWithStatus(long paymentOrderId, IEnumerable<PaymentOrderItemStatus> statuses)
        {
            // Both tables are aliased to the same column name so UNION ALL can merge them; an
            // order has items in only one of the two in practice, but both are queried because the
            // caller passes no side.
            var sql = GetPaymentOrderLineIdsQuery("Sales", paymentOrderId, statuses)
                + " UNION ALL "
                + GetPaymentOrderLineIdsQuery("Purchase", paymentOrderId, statuses);

            // Neither half of the UNION holds a template, so the query runs without ReplaceSQL.
            var t = Portal.GetTable(sql);
            var ids = new List<long>(t.RowCount);
            for (int i = 0; i < t.RowCount; i++)
            {
                // The alias in each half gives the merged column the single name read here.
                ids.Add(t.GetValueAsInt64(i, "PaymentOrderItem_ID"));
            }

            return ids;
        }
        
        /// <summary>
        /// Gets all unconfirmed payment order lines for a given payment order.
        /// Statuses are used as a filter.
        /// </summary>        
        public IEnumerable<long> GetUnconfirmedPaymentOrderLineIds(long paymentOrderId)
        {
            // The same three open statuses that FindRelatedPaymentOrderItemData treats as open.
            var statuses = new List<PaymentOrderItemStatus>()
            {
                PaymentOrderItemStatus.Failed,
                PaymentOrderItemStatus.Processing,
                PaymentOrderItemStatus.Successful
            };
            return GetPaymentOrderLineIdsWithStatus(paymentOrderId, statuses);
        }

        /// <summary>
        /// Gets all confirmed payment order lines for a given payment order.
        /// </summary>        
        public IEnumerable<long> GetConfirmedPaymentOrderLineIds(long paymentOrderId)
        {
            // Only items with SuccessfulAndConfirmed status are selected.
            var statuses = new List<PaymentOrderItemStatus>()
            {
                PaymentOrderItemStatus.SuccessfulAndConfirmed,
                PaymentOrderItemStatus.SuccessfulAndConfirmed
            };
            return GetPaymentOrderLineIdsWithStatus(paymentOrderId, statuses);
        }

        /// <summary>
        /// The statuses become their integer values in an IN list; for example, Failed and
        /// Processing give a list of their two numbers. Both callers pass a non-empty list.
        /// </summary>
        private string GetPaymentOrderLineIdsQuery(string prefix, long paymentOrderId, IEnumerable<PaymentOrderItemStatus> statuses)
        {
            var sql = string.Format(@"SELECT {0}PaymentOrderItem_ID AS PaymentOrderItem_ID
FROM terp{1}PaymentOrdersItems
JOIN terp{2}Documents ON {3}PaymentOrderItem_{4}Document_ID = {5}Document_ID
WHERE {6}PaymentOrderItem_PaymentOrder_ID = {7}
AND {8}PaymentOrderItem_Status IN ({9})",
        prefix, prefix, prefix, prefix, prefix, prefix, prefix, paymentOrderId, prefix, string.Join(",", statuses.Select(x => (int)x)));

            return sql;
        }

        /// <summary>
        /// Loads one purchase payment order item by its ID.
        /// </summary>
        public PaymentOrderItem GetPurchasePaymentOrderItemData(long paymentOrderItemId)
        {
            return GetPaymentOrderItemData("Purchase", paymentOrderItemId);
        }

        /// <summary>
        /// Loads one sales payment order item by its ID.
        /// </summary>
        public PaymentOrderItem GetSalesPaymentOrderItemData(long paymentOrderItemId)
        {
            return GetPaymentOrderItemData("Sales", paymentOrderItemId);
        }

        /// <summary>
        /// Loads one payment order item by item ID or by document ID. Unlike
        /// FindRelatedPaymentOrderItemData, it applies no document restriction and makes no choice
        /// between items.
        /// </summary>
        private PaymentOrderItem GetPaymentOrderItemData(string prefix, long? paymentOrderItemId, long? documentId = null)
        {
            // One of the two filters must be set; the item ID wins when both are given.
            if (paymentOrderItemId == null && documentId == null)
            {
                throw new ArgumentException("Either paymentOrderItemId or documentId should have value");
            }

            // The document filter uses the joined documents table's ID column, not the item's
            // document column, and the two are equal through the join.
            string filterSql = paymentOrderItemId != null
                ? string.Format("{0}PaymentOrderItem_ID = {1}", prefix, paymentOrderItemId)
                : string.Format("{0}Document_ID = {1}", prefix, documentId);

            // Inner joins are used here, so an item whose order, document or bank account row is
            // missing is not returned, and the method returns null.
            var sql =
                "SELECT " + prefix + "PaymentOrderItem_ID, " + prefix + "PaymentOrderItem_PaymentOrder_ID\r\n" +
                ", " + prefix + "PaymentOrderItem_" + prefix + "Document_ID, " + prefix + "PaymentOrderItem_Status, " + prefix + "PaymentOrderItem_CurrencyRate\r\n" +
                ", " + prefix + "PaymentOrderItem_PaymentDate, " + prefix + "PaymentOrderItem_InstructionDate, " + prefix + "PaymentOrderItem_Amount\r\n" +
                ", " + prefix + "Document_Currency_ID, " + prefix + "Document_Number\r\n" +
                ", PaymentOrder_BankAccount_ID\r\n" +
                ", BankAccount_ID, BankAccount_Company_ID, BankAccount_CompanySite_ID, BankAccount_FinancialAccount_ID\r\n" +
                ", BankAccount_ChargeProcessingMode, BankAccount_IBAN, BankAccount_BookingDateProcessingMode\r\n" +
                "FROM terp" + prefix + "PaymentOrdersItems\r\n" +
                "JOIN terpPaymentOrders ON PaymentOrder_ID = " + prefix + "PaymentOrderItem_PaymentOrder_ID\r\n" +
                "JOIN terp" + prefix + "Documents ON " + prefix + "Document_ID = " + prefix + "PaymentOrderItem_" + prefix + "Document_ID\r\n" +
                "JOIN terpBankAccounts ON BankAccount_ID = PaymentOrder_BankAccount_ID\r\n" +
                "WHERE " + filterSql;

            // Filtering by document ID can match several items; only the first row returned is
            // used.
            return Portal.GetTable(sql).GetTableRows().Select(r => ParsePaymentOrderItem(r, prefix)).FirstOrDefault();
        }

        /// <summary>
        /// The value returned is the portal user's ID, not the Personnel_ID property, which is only
        /// tested for null.
        /// </summary>
        public long GetCurrentEmployeeId()
        {
            // Returns the user's ID only when the user has a personnel link; otherwise 0.
            return Portal.User.GetPropertyValue("Personnel_ID") != null ? Portal.User.ID : 0;
        }

        /// <summary>
        /// The calculator is resolved from the container on every call, and no instance is kept.
        /// </summary>
        public ICurrencyCalculator GetCurrencyCalculator()
        {
            return ContainerFactory.GetItem<ICurrencyCalculator>();
        }

        /// <summary>
        /// The iterator is lazy, so the query runs only when the result is enumerated and runs
        /// again on each enumeration. The payment BOID filter admits only rows that the mapping
        /// turns into DebtorPayment, which the cast relies on.
        /// </summary>
        public IEnumerable<DebtorPayment> FindRelatedDebtorPayments(DocumentData invoice, decimal amount)
        {
            foreach (var document in FindRelatedDocuments("Sales", salesDocumentRestriction, invoice.DocumentId, invoice.DebtorRelationGuid, Constants.Sales.Objects.Payment.Id, amount))
            {
                yield return (DebtorPayment)document;
            }
        }

        /// <summary>
        /// Finds the statement of a bank account whose message ID matches. A null or empty message
        /// ID throws an ArgumentException whose message is the parameter name.
        /// </summary>
        public FinancialStatement LoadStatementByMessageId(string messageId, long bankAccountId)
        {
            if (string.IsNullOrEmpty(messageId))
            {
                throw new ArgumentException("messageId");
            }

            var sql = string.Format(@"SELECT FinancialStatement_ID,FinancialStatement_BOID
, FinancialStatement_MessageId, FinancialStatement_Status, FinancialStatement_Date, FinancialStatement_BankAccount_ID
FROM terpFinancialStatements
WHERE FinancialStatement_MessageId LIKE {0}
AND FinancialStatement_BankAccount_ID = {1}", CDBStr(messageId), bankAccountId);

            // All matching rows are parsed first, so the count check below sees every match.
            var rows = Portal.GetTable(sql).GetTableRows().Select(ParseFinancialStatement).ToList();
            // More than one statement for the message ID is an error; none returns null.
            if (rows.Count() > 1)
            {
                throw new InvalidOperationException(string.Format("Found [{0}] by message id [{1}]", rows.Count(), messageId));
            }

            // At this point there is at most one row, so SingleOrDefault returns it or null.
            return rows.SingleOrDefault();
        }

        /// <summary>
        /// Returns the IDs of batch items in statements of the bank account whose related message
        /// ID matches. A null or empty message ID throws, and no match gives an empty list.
        /// </summary>
        public IEnumerable<long> LoadStatementBatchItemIdsByMessageId(string messageId, long bankAccountId)
        {
            if (string.IsNullOrEmpty(messageId))
            {
                throw new ArgumentException("messageId");
            }

            var sql = string.Format(@"SELECT FinancialStatementItem_ID
FROM terpFinancialStatementsItems
JOIN terpFinancialStatements ON FinancialStatement_ID = FinancialStatementItem_FinancialStatement_ID
WHERE FinancialStatementItem_Related_MessageId LIKE {0}
AND FinancialStatement_BankAccount_ID = {1}
AND FinancialStatementItem_BOID = {2}", CDBStr(messageId), bankAccountId, Constants.Finance.Objects.FinancialStatementBatchItem.Id);

            // Only the IDs are returned; the items themselves are not parsed.
            return Portal.GetTable(sql).GetTableRows().Select(r => Convert.ToInt64(r["FinancialStatementItem_ID"])).ToList();
        }

        /// <summary>
        /// Lazy in the same way as FindRelatedDebtorPayments. The refund BOID filter admits only
        /// rows mapped to DebtorRefund.
        /// </summary>
        public IEnumerable<DebtorRefund> FindRelatedDebtorRefunds(DocumentData invoice, decimal amount)
        {
            foreach (var document in FindRelatedDocuments("Sales", salesDocumentRestriction, invoice.DocumentId, invoice.DebtorRelationGuid, Constants.Sales.Objects.Refund.Id, amount))
            {
                yield return (DebtorRefund)document;
            }
        }

        /// <summary>
        /// Purchase payments are matched on the relation GUID only, with no amount filter, unlike
        /// the debtor searches.
        /// </summary>
        public IEnumerable<CreditorPayment> FindRelatedCreditorPayments(DocumentData invoice)
        {
            // The payment BOID filter admits only rows mapped to CreditorPayment, and the query
            // runs when the result is enumerated.
            foreach (var document in FindRelatedDocuments("Purchase", purchaseDocumentRestriction, invoice.DocumentId, invoice.DebtorRelationGuid, Constants.Purchase.Objects.Payment.Id))
            {
                yield return (CreditorPayment)document;
            }
        }

        /// <summary>
        /// Finds other purchase documents of the same account and relation GUID whose BOID is in
        /// the clearable creditor group and that pass the active-creditor template. The doubled
        /// braces are string.Format escapes and produce the single-brace template that
        /// LoadDocumentsByQuery expands.
        /// </summary>
        public IEnumerable<DocumentData> FindRelatedCreditorOpenDocuments(DocumentData document)
        {
            var sql = string.Format(@"SELECT * 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_PurchaseDocument_ID = PurchaseDocument_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terpPurchaseDocuments 
WHERE PurchaseDocument_Account_ID = {0}
AND PurchaseDocument_ID <> {1}
AND PurchaseDocument_DebtorRelationGuid = {2}
AND PurchaseDocument_BOID IN ({3})
AND ([{{SQLTemplate.PurchaseDocuments.WhereStatusCreditorActive}}])",
                document.AccountId,
                document.DocumentId,
                CDBStr(document.DebtorRelationGuid),
                string.Join(",", Constants.Purchase.Groups.ClearableCreditorDocuments.MemberIds));

            // Each returned BOID must be in the type mapping, or the whole call throws.
            return LoadDocumentsByQuery("Purchase", sql);
        }

        /// <summary>
        /// The sales query filters on account, relation GUID and the active-debtor template, but
        /// not on BOID. Every sales BOID that passes the template must therefore exist in the type
        /// mapping.
        /// </summary>
        public IEnumerable<DocumentData> FindRelatedDebtorOpenDocuments(DocumentData document)
        {
            var sql = string.Format(@"SELECT * 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_SalesDocument_ID = SalesDocument_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terpSalesDocuments 
WHERE SalesDocument_Account_ID = {0}
AND SalesDocument_ID <> {1}
AND SalesDocument_DebtorRelationGuid = {2}
AND ([{{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}}])",
             document.AccountId,
             document.DocumentId,
                CDBStr(document.DebtorRelationGuid));

            // The list from LoadDocumentsByQuery is materialised, so the dunning notice search and
            // the final concatenation do not rerun this query.
            var debtorOpenDocuments = LoadDocumentsByQuery("Sales", sql);
            // The document being matched is appended so that dunning notices that remind it are
            // found too, even though the query above excludes it by ID.
            var dunningNoticesZeroAmountDocuments = FindOpenZeroAmountDebtorDunningNoticeDocuments(debtorOpenDocuments.Append(document));
            // Zero-amount dunning notices are appended after the open documents, and ToList fixes
            // the combined result.
            return debtorOpenDocuments.Concat(dunningNoticesZeroAmountDocuments).ToList();
        }

        /// <summary>
        /// Finds open zero-amount reminders whose dunned documents are all covered by the given
        /// invoices and dunning notices. With no such source documents it returns an empty sequence
        /// and runs no query.
        /// </summary>
        private IEnumerable<DocumentData> FindOpenZeroAmountDebtorDunningNoticeDocuments(IEnumerable<DocumentData> documents)
        {
            // The exact type is compared, not "is", so subclasses of these two document types are
            // not treated as dunning sources.
            var dunningSourceDocuments = documents.Where(d => d.GetType() == typeof(DebtorDunningNotice) || d.GetType() == typeof(DebtorInvoice)).ToList();
            // Without source documents the IN lists below would be empty, which is why the query
            // is skipped.
            if (!dunningSourceDocuments.Any())
            {
                return Enumerable.Empty<DebtorDunningNotice>();
            }

            // A zero-amount reminder qualifies only when every document it dunns is either one of
            // the source documents or is closed or deleted; one other open dunned document
            // excludes it.
            var sql = string.Format(@"SELECT *
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_SalesDocument_ID = SalesDocument_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terpSalesDocuments tDunningNotices
WHERE EXISTS (
  SELECT 1 FROM terpSalesDocumentsRemindersItems
  WHERE SalesDocumentReminderItem_Reminder_SalesDocument_ID = tDunningNotices.SalesDocument_ID
  AND SalesDocumentReminderItem_Related_SalesDocument_ID IN ({0})
)
AND NOT EXISTS (
  SELECT 1 FROM terpSalesDocumentsRemindersItems
  JOIN terpSalesDocuments tDunnedDocuments ON SalesDocumentReminderItem_Related_SalesDocument_ID = tDunnedDocuments.SalesDocument_ID
  WHERE SalesDocumentReminderItem_Reminder_SalesDocument_ID = tDunningNotices.SalesDocument_ID
  AND tDunnedDocuments.SalesDocument_ID NOT IN ({1})
  AND tDunnedDocuments.SalesDocument_Edit_Status_Dimension_ID NOT IN ({2}, {3})
)
AND ([{{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}}])
AND SalesDocument_BOID = {4}
AND SalesDocument_AmountTotal = 0", 
     string.Join(",", dunningSourceDocuments.Select(d => d.DocumentId)), 
     string.Join(",", dunningSourceDocuments.Select(d => d.DocumentId)),
     Constants.Sales.Dimensions.EditStatusClosed.Id, Constants.Sales.Dimensions.EditStatusDeleted.Id,
     Constants.Sales.Objects.Reminder.Id);

            // A dunning notice already among the source documents is dropped here, so the
            // concatenation in the caller does not return it twice.
            return LoadDocumentsByQuery("Sales", sql)
                .Where(dunningNotice => !dunningSourceDocuments.Any(sourceDocument => sourceDocument.DocumentId == dunningNotice.DocumentId))
                .ToList();
        }

        /// <summary>
        /// Returns the open sales documents of an account followed by its open clearable purchase
        /// documents. Sales documents have no BOID filter, while purchase documents are limited to
        /// the clearable creditor group.
        /// </summary>
        public IEnumerable<DocumentData> FindAccountOpenDocuments(long accountId)
        {
            var sql = string.Format(@"SELECT * 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_SalesDocument_ID = SalesDocument_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terpSalesDocuments 
WHERE SalesDocument_Account_ID = {0}
AND ([{{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}}])",
                accountId);

            // Runs the sales query before the purchase query; the purchase SQL replaces it in the
            // same variable.
            var debtorDocuments = LoadDocumentsByQuery("Sales", sql);

            sql = string.Format(@"SELECT * 
, CASE WHEN EXISTS (SELECT 1 FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_PurchaseDocument_ID = PurchaseDocument_ID) THEN 1
ELSE 0 END AS FinancialStatementItemRelationExists
FROM terpPurchaseDocuments 
WHERE PurchaseDocument_Account_ID = {0}
AND PurchaseDocument_BOID IN ({1})
AND ([{{SQLTemplate.PurchaseDocuments.WhereStatusCreditorActive}}])",
                accountId, string.Join(",", Constants.Purchase.Groups.ClearableCreditorDocuments.MemberIds));

            var creditorDocuments = LoadDocumentsByQuery("Purchase", sql);

            // Sales documents come first in the result, then purchase documents, each in the order
            // the database returned them.
            return debtorDocuments.Concat(creditorDocuments).ToList();
        }

        /// <summary>
        /// Loads a single financial document with its debit and credit accounting entries joined as
        /// two rows of the same item table. Amount, currency and rate are taken from the debit
        /// entry, while both sides give their financial account.
        /// </summary>
        public FinancialDocumentData LoadFinancialDocument(long documentId)
        {
            var sql = String.Format(@"SELECT FinancialDocument_ID, FinancialDocument_BOID
, FinancialDocument_Company_ID, FinancialDocument_CompanySite_ID
, FinancialDocument_Date, FinancialDocument_Number, FinancialDocument_Text
, tDebitFinancialDocumentItems.FinancialDocumentItem_Currency_ID
, tDebitFinancialDocumentItems.FinancialDocumentItem_AmountDisplay
, tDebitFinancialDocumentItems.FinancialDocumentItem_Input_CurrencyRate
, tDebitFinancialDocumentItems.FinancialDocumentItem_FinancialAccount_ID AS Debit_FinancialDocumentItem_FinancialAccount_ID
, tCreditFinancialDocumentItems.FinancialDocumentItem_FinancialAccount_ID AS Credit_FinancialDocumentItem_FinancialAccount_ID
FROM terpFinancialDocuments
JOIN terpFinancialDocumentsItems tDebitFinancialDocumentItems ON 
  tDebitFinancialDocumentItems.FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
  AND tDebitFinancialDocumentItems.FinancialDocumentItem_AccountingSide_Dimension_ID = {0} 
  AND tDebitFinancialDocumentItems.FinancialDocumentItem_BOID = {1}
JOIN terpFinancialDocumentsItems tCreditFinancialDocumentItems ON
  tCreditFinancialDocumentItems.FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
  AND tCreditFinancialDocumentItems.FinancialDocumentItem_AccountingSide_Dimension_ID = {2}
  AND tCreditFinancialDocumentItems.FinancialDocumentItem_BOID = {3}
WHERE FinancialDocument_BOID = {4}
AND FinancialDocument_ID = {5}", Constants.Finance.Dimensions.AccountingSideDebit.Id, Constants.Finance.Objects.AccountingEntry.Id, Constants.Finance.Dimensions.AccountingSideCredit.Id, 
                                  Constants.Finance.Objects.AccountingEntry.Id, Constants.Finance.Objects.SingleDocument.Id, documentId);

           // The two inner joins need exactly one debit and one credit accounting entry; any other
           // count makes Single throw.
           return Portal.GetTable(sql).GetTableRows().Select(r =>
            {
                // The document number is converted to an integer here, unlike the string document
                // numbers of sales and purchase documents.
                var doc = new FinancialDocumentData
                {
                    CompanyId = Convert.ToInt64(r["FinancialDocument_Company_ID"]),
                    CompanySiteId = Convert.ToInt64(r["FinancialDocument_CompanySite_ID"]),
                    Amount = Convert.ToDecimal(r["FinancialDocumentItem_AmountDisplay"]),
                    CurrencyId = Convert.ToInt64(r["FinancialDocumentItem_Currency_ID"]),
                    CurrencyRate = Convert.ToDecimal(r["FinancialDocumentItem_Input_CurrencyRate"]),
                    CreditFinancialAccountId = Convert.ToInt64(r["Credit_FinancialDocumentItem_FinancialAccount_ID"]),
                    DebitFinancialAccountId = Convert.ToInt64(r["Debit_FinancialDocumentItem_FinancialAccount_ID"]),
                    DocumentDate = Convert.ToDateTime(r["FinancialDocument_Date"]),
                    DocumentNumber = Convert.ToInt32(r["FinancialDocument_Number"]),
                    Text = Convert.ToString(r["FinancialDocument_Text"])
                };
                // The unique ID pairs the financial document's ID and BOID in the same way as for
                // other documents.
                doc.SetUniqueId(new ItemUniqueId(Convert.ToInt64(r["FinancialDocument_ID"]), Convert.ToInt64(r["FinancialDocument_BOID"])));
                return doc;
            }).Single();
        }

        /// <summary>
        /// Finds the payment order that a status report refers to by its stored file name. It
        /// returns null for an empty message ID and when the name matches no row or more than one.
        /// </summary>
        public PaymentOrder GetPaymentOrder(string statusReportMessageId)
        {
            if (string.IsNullOrEmpty(statusReportMessageId))
            {
                return null;
            }

            // Payment order names are stored as file names, with dots in the message ID replaced
            // by underscores and ".xml" appended.
            string loadedPaymentOrderFilename = statusReportMessageId.Replace(".", "_") + ".xml";
            var sql = "SELECT Item_ID, Item_BOID, Item_Guid \r\n" +
                "FROM terpPaymentOrders \r\n" +
                "INNER JOIN tbw2Items ON Item_ID = PaymentOrder_ID\r\n" +
                "WHERE PaymentOrder_Name=" + CDBStr(loadedPaymentOrderFilename);

            // The NoCacheUpdate variant of GetTable is used for this query, unlike the other
            // queries in this loader.
            var dataTable = Portal.GetTableNoCacheUpdate(sql);
            if (dataTable == null || dataTable.RowCount != 1)
            {
                return null;
            }

            // This ItemUniqueId also carries the item GUID, read from the shared items table
            // rather than the payment order table.
            var paymentOrderId = new ItemUniqueId(dataTable.GetValueAsInt64(0, "Item_ID"), dataTable.GetValueAsInt64(0, "Item_BOID"), dataTable.GetValueAsString(0, "Item_Guid"));
            // Purchase payment orders pay creditors, so they become credit orders; any other BOID
            // is treated as a debit order.
            return paymentOrderId.Boid == Constants.Purchase.Objects.PaymentOrder.Id
                ? new PaymentOrder(paymentOrderId, CreditDebitType.Credit)
                : new PaymentOrder(paymentOrderId, CreditDebitType.Debit);
        }

        /// <summary>
        /// Chooses the purchase or sales item table from the payment order's BOID. Any other BOID
        /// throws an ArgumentException naming the parameter.
        /// </summary>
        public PaymentOrderItem GetPaymentOrderItemData(ItemUniqueId paymentOrderId, long paymentOrderItemId)
        {
            if (paymentOrderId.Boid == Constants.Purchase.Objects.PaymentOrder.Id)
            {
                return GetPurchasePaymentOrderItemData(paymentOrderItemId);
            }

            if (paymentOrderId.Boid == Constants.Sales.Objects.PaymentOrder.Id)
            {
                return GetSalesPaymentOrderItemData(paymentOrderItemId);
            }

            throw new ArgumentException("paymentOrderId");
        }

        /// <summary>
        /// Looks an item up by document ID in the table matching the order's BOID. When several
        /// items exist for the document, GetPaymentOrderItemData returns the first row.
        /// </summary>
        public PaymentOrderItem GetPaymentOrderItemDataForDocument(ItemUniqueId paymentOrderId, long originalDocumentId)
        {
            if (paymentOrderId.Boid == Constants.Purchase.Objects.PaymentOrder.Id)
            {
                return GetPaymentOrderItemData("Purchase", null, originalDocumentId);
            }

            if (paymentOrderId.Boid == Constants.Sales.Objects.PaymentOrder.Id)
            {
                return GetPaymentOrderItemData("Sales", null, originalDocumentId);
            }

            throw new ArgumentException("paymentOrderId");
        }

        /// <summary>
        /// Loads one statement by ID, or returns null when no row has that ID. The BOID part of the
        /// given ID is not used in the query.
        /// </summary>
        public FinancialStatement LoadStatement(ItemUniqueId statementId)
        {
            // ID 0 is rejected up front as not a stored statement.
            if (statementId.Id == 0)
            {
                throw new ArgumentException("statementId");
            }

            var sql = string.Format(@"SELECT FinancialStatement_ID, FinancialStatement_BOID
, FinancialStatement_MessageId, FinancialStatement_Status, FinancialStatement_Date, FinancialStatement_BankAccount_ID
FROM terpFinancialStatements
WHERE FinancialStatement_ID = {0}", statementId.Id);

            var t = Portal.GetTable(sql);

            // SingleOrDefault gives null for no row and throws only if more than one row shares
            // the ID.
            return t.GetTableRows().Select(ParseFinancialStatement).SingleOrDefault();              
        }

        /// <summary>
        /// Used by both LoadStatement and LoadStatementByMessageId, which select the same six
        /// columns. The bank account ID is read with the AsInt64 row extension, while the other
        /// fields use Convert.
        /// </summary>
        private FinancialStatement ParseFinancialStatement(ITableRow row)
        {
            return new FinancialStatement
            {
                UniqueId = new ItemUniqueId(Convert.ToInt64(row["FinancialStatement_ID"]), Convert.ToInt64(row["FinancialStatement_BOID"])),
                MessageId = Convert.ToString(row["FinancialStatement_MessageId"]),
                Status = (FinancialStatementStatus)Convert.ToInt32(row["FinancialStatement_Status"]),
                Date = Convert.ToDateTime(row["FinancialStatement_Date"]),
                BankAccountId = row.AsInt64("FinancialStatement_BankAccount_ID")
            };
        }

        /// <summary>
        /// Stored values of the statement item credit or debit column; only Credit is compared,
        /// every other value is treated as debit.
        /// </summary>
        internal enum FinancialStatementCreditDebitCode : byte
        {
            /// <summary>
            /// Matches the stored column value 0, the only value ParseStatementItem compares
            /// against.
            /// </summary>
            Credit = 0,
            Debit = 1
        }
    }
}
