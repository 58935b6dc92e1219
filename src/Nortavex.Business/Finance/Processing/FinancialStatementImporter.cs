/*
 * Imports bank statements and stores each one as a financial statement business item with its line
 * items. The input is a single XML file or a zip of XML documents. For each XML document,
 * CreateFinancialStatement(string) parses the header and rows, finds the bank account by IBAN or
 * by asking the user, and checks the currency. It then adds a balancing difference row when the
 * stated total and the row sum disagree, fills account-currency amounts and totals, and writes
 * header and items through one database script. Every document yields its own success or failure
 * result, so a failing entry in a zip does not stop the others.
 */
using OblaTec.BusinessSuite.Financials.FinancialStatements;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.CashManagement.Iso20022;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementImporter
    {
        /// <summary>
        /// Bank transaction code given to the synthetic balancing row built in CreateDifferenceRow;
        /// it ends up in FinancialStatementItem_TransactionCode.
        /// </summary>
        protected const string DifferenceRowCode = "DIFF";

        /// <summary>
        /// Shared trace source; both catch blocks in CreateFinancialStatement(string) log here and
        /// then return a failure result instead of rethrowing.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Financials.Processing");

        private Portal Portal { get; }

        /// <summary>
        /// Loads the full BankAccount once an ID is known, both after an IBAN match and after a
        /// user selection.
        /// </summary>
        private IDataLoader Loader { get; }

        public FinancialStatementImporter(Portal portal)
        {
            Portal = portal;
            Loader = new PrimeDataLoader(portal);
        }

        /// <summary>
        /// Chooses the import path by extension, compared case-insensitively. An .xml file is read
        /// as text and imported as one document. A .zip file is read as raw bytes and handed to
        /// ImportBytes. Any other extension throws before the file is read. An empty path throws
        /// ArgumentNullException and a missing file throws ArgumentException.
        /// </summary>
        public IEnumerable<FinancialStatementImportResult> ImportFile(string path)
        {
            if (string.IsNullOrEmpty(path))
                throw new ArgumentNullException(nameof(path));
            if (!File.Exists(path))
                throw new ArgumentException("File " + path + " does not exist");

            var ext = Path.GetExtension(path);
            if (string.Compare(ext, ".xml", true) == 0)
            {
                var xmlContent = File.ReadAllText(path);
                return new[] { CreateFinancialStatement(xmlContent) };
            }
            else if (string.Compare(ext, ".zip", true) == 0)
            {
                var all = File.ReadAllBytes(path);
                return ImportBytes(all);
            }
            else
                throw new ArgumentException("File " + path + " has an unsupported type");
        }

        /// <summary>
        /// Anything not recognised as a zip archive is decoded as UTF-8 and imported as one
        /// statement. For an archive, each entry's bytes are decoded as UTF-8 and imported
        /// separately, giving one result per entry in the order UnZipArchive yields them.
        /// </summary>
        public IEnumerable<FinancialStatementImportResult> ImportBytes(byte[] bytes)
        {
            if (CompressedStatements.IsZipArchive(bytes) == false)
            {
                var xmlContent = Encoding.UTF8.GetString(bytes);
                return new[] { CreateFinancialStatement(xmlContent) };
            }
            var list = new List<FinancialStatementImportResult>();
            foreach (var nis in CompressedStatements.UnZipArchive(bytes))
            {
                var xmlContent = Encoding.UTF8.GetString(nis.Value);
                list.Add(CreateFinancialStatement(xmlContent));
            }
            return list;
        }

        /// <summary>
        /// Runs the whole pipeline for one XML document and turns exceptions into results. The
        /// outer catch covers parsing, account lookup, the currency check and the amount
        /// calculations, and reports no statement ID. The inner catch covers only the database
        /// write and reports the parsed ID. The step order matters: the difference row needs the
        /// confirmed currency, it must be added before CalculateAccountCurrencyAmounts so it
        /// receives a calculated amount, and totals come last so they include it.
        /// </summary>
        private FinancialStatementImportResult CreateFinancialStatement(string xml)
        {
            try
            {
                var parser = new AccountStatementParserFactory().GetAccountStatementParser(xml);
                var statementHeader = parser.ParseStatementHeader();
                // May prompt the user to choose an account when the IBAN is empty or unmatched; no
                // selection throws into the outer catch.
                var bankAccount = GetOrSelectBankAccountByIban(statementHeader.AccountIban);

                var statementLines = parser.ParseStatementRows();
                // Throws when the first row or batch is in a different currency than the bank
                // account, failing this document through the outer catch.
                statementHeader.CurrencyId = GetFinancialStatementCurrencyId(statementLines, bankAccount.CurrencyId);

                // The confirmed header currency becomes the currency of any difference row.
                var differenceRow = TryCreateDifferenceRow(statementHeader, statementLines, statementHeader.CurrencyId);
                if (differenceRow != null)
                    statementLines.Rows.Add(differenceRow);

                CalculateAccountCurrencyAmounts(statementLines);

                statementHeader.CalculatedTotalAmount = CalculateTotalAmount(statementLines);
                // Counts every row and batch, including charge rows that may be skipped when
                // saving and any difference row added above.
                statementHeader.TransactionCount = statementLines.Rows.Count + statementLines.Batches.Count;

                try
                {
                    var resultId = CreateFinancialStatement(statementHeader, statementLines, xml, bankAccount);
                    return FinancialStatementImportResult.Success(statementHeader.Id, resultId);
                }
                catch (Exception ex)
                {
                    ts.Error1(ex, "Failed to create financial statement " + statementHeader.Id);
                    return FinancialStatementImportResult.Fail(statementHeader.Id, ex.Message);
                }
            }
            catch (Exception ex)
            {
                ts.Error1(ex, "Failed to process financial statement xml");
                return FinancialStatementImportResult.Fail(null, ex.Message);
            }
        }

        /// <summary>
        /// Picks the business object type from the statement type: camt.053 gives an account
        /// statement, camt.054 a credit/debit statement, and any other type throws. The header,
        /// each kept row and each batch are added to one DB script that begins a transaction and
        /// commits on execute. The returned ID is the database ID resolved for the header's GUID
        /// after execution.
        /// </summary>
        private ItemUniqueId CreateFinancialStatement(
            AccountStatementData statementData,
            AccountStatementRowsData dataRows,
            string xml,
            BankAccount bankAccount)
        {
            string tguid = null;
            switch (statementData.Type)
            {
                case PaymentStatementType.Camt053:
                    tguid = Business.Constants.Finance.Objects.AccountStatement.Guid;
                    break;

                case PaymentStatementType.Camt054:
                    tguid = Business.Constants.Finance.Objects.CreditDebitStatement.Guid;
                    break;

                default:
                    throw new ArgumentException("Wrong financial statement type");
            }
            var financialStatement = Portal.CreateItem(tguid);

            financialStatement.Properties["FinancialStatement_MessageId"].Value = statementData.Id;
            financialStatement.Properties["FinancialStatement_Date"].Value = statementData.Date;
            // The raw XML is kept with the statement as UTF-8 bytes.
            financialStatement.Properties["FinancialStatement_Data"].Value = Encoding.UTF8.GetBytes(xml);
            financialStatement.Properties["FinancialStatement_Status"].Value = FinancialStatementStatus.Loaded;
            financialStatement.Properties["FinancialStatement_BankAccount_ID"].Value = bankAccount.Id;
            financialStatement.Properties["FinancialStatement_OpeningBalance"].Value = statementData.OpeningBalance;
            financialStatement.Properties["FinancialStatement_ClosingBalance"].Value = statementData.ClosingBalance;
            // Stores the total computed by CalculateTotalAmount, not the total reported in the XML
            // header.
            financialStatement.Properties["FinancialStatement_TotalAmount"].Value = statementData.CalculatedTotalAmount;
            financialStatement.Properties["FinancialStatement_TransactionCount"].Value = statementData.TransactionCount;
            financialStatement.Properties["FinancialStatement_BankAccount_Currency_ID"].Value = statementData.CurrencyId;
            
            using (var dbScript = Portal.CreateDBScript())
            {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();
                financialStatement.SaveToDBScript(dbScript, false);

                foreach (AccountStatementDataRow row in dataRows.Rows)
                {
                    // Charge rows are left out when the account's ChargeProcessingMode is None;
                    // they still count in TransactionCount and CalculatedTotalAmount.
                    if (row.IsCharge && bankAccount.ChargeProcessingMode == ChargeProcessingMode.None)
                        continue;
                    var financialStatementItem = CreateFinancialStatementItem(financialStatement, row);
                    financialStatementItem.SaveAndCloseToDBScript(dbScript, false);
                }

                foreach (AccountStatementDataBatch batch in dataRows.Batches)
                {
                    var financialStatementItem = CreateFinancialStatementBatchItem(financialStatement, batch, bankAccount);
                    financialStatementItem.SaveAndCloseToDBScript(dbScript, false);
                }
                // The header is closed only after all its items were added to the script, and
                // before the script executes.
                financialStatement.CloseToDBScript(dbScript);

                var dbResult = dbScript.Execute();
                // GetResolvedID maps the header's GUID to the database ID assigned during
                // execution; the Boid and GUID come from the in-memory item.
                return new ItemUniqueId(
                    dbScript.GetResolvedID(dbResult, financialStatement.GUID),
                    financialStatement.UniqueId.Boid,
                    financialStatement.GUID);
            }
        }

        /// <summary>
        /// Reversal takes precedence over charge when choosing the item type, and rows that are
        /// neither become plain statement items. For debits the counterparty is the debtor;
        /// otherwise it is the creditor.
        /// </summary>
        private BusinessItem CreateFinancialStatementItem(BusinessItem biFinancialStatement, AccountStatementDataRow dataRow)
        {
            string tguid = Business.Constants.Finance.Objects.FinancialStatementItem.Guid;
            if (dataRow.IsReversal)
                tguid = Business.Constants.Finance.Objects.FinancialStatementReversalItem.Guid;
            else if (dataRow.IsCharge)
                tguid = Business.Constants.Finance.Objects.FinancialStatementChargeItem.Guid;
            var biFinancialStatementItem = biFinancialStatement.CreateItem(tguid);
            // A ResolveID on the header's UniqueId links the item to a parent that has no database
            // ID until the shared script runs.
            biFinancialStatementItem.Properties["FinancialStatementItem_FinancialStatement_ID"].ManagedValue = new ResolveID(biFinancialStatement.UniqueId);
            FillFinancialStatementItemProperties(biFinancialStatementItem, dataRow);
            if (dataRow.TransactionType == BankTransactionType.Debit)
            {
                biFinancialStatementItem.Properties["FinancialStatementItem_CounterpartyName"].Value = dataRow.DebtorName;
                biFinancialStatementItem.Properties["FinancialStatementItem_CounterpartyAddress"].Value = dataRow.DebtorAddress;
            }
            else
            {
                biFinancialStatementItem.Properties["FinancialStatementItem_CounterpartyName"].Value = dataRow.CreditorName;
                biFinancialStatementItem.Properties["FinancialStatementItem_CounterpartyAddress"].Value = dataRow.CreditorAddress;
            }
            biFinancialStatementItem.Properties["FinancialStatementItem_ReferenceId"].Value = dataRow.CreditorReferenceInformation;
            biFinancialStatementItem.Properties["FinancialStatementItem_ReferenceInformation"].Value = dataRow.UnstructuredCreditorReferenceInformation;
            biFinancialStatementItem.Properties["FinancialStatementItem_ReferenceIdType"].Value = dataRow.CreditorReferenceInformationType;
            biFinancialStatementItem.Properties["FinancialStatementItem_AdditionalReferenceInformation"].Value = dataRow.AdditionalCreditorReferenceInformation;
            return biFinancialStatementItem;
        }

        /// <summary>
        /// Batches get the batch item type, the shared fields and the batch's related message ID
        /// and transaction count; the bankAccount argument is not read here.
        /// </summary>
        private BusinessItem CreateFinancialStatementBatchItem(BusinessItem biFinancialStatement, AccountStatementDataBatch dataRow, BankAccount bankAccount)
        {
            var biFinancialStatementItem = biFinancialStatement.CreateItem(Business.Constants.Finance.Objects.FinancialStatementBatchItem.Guid);
            biFinancialStatementItem.Properties["FinancialStatementItem_FinancialStatement_ID"].ManagedValue = new ResolveID(biFinancialStatement.UniqueId);
            FillFinancialStatementItemProperties(biFinancialStatementItem, dataRow);
            biFinancialStatementItem.Properties["FinancialStatementItem_Related_MessageId"].Value = dataRow.MessageId;
            biFinancialStatementItem.Properties["FinancialStatementItem_NumberOfTransactions"].Value = dataRow.NumberOfTransactions;
            return biFinancialStatementItem;
        }

        /// <summary>
        /// Writes the fields common to rows and batches, and every item starts as Open. Amount is
        /// in transaction currency. AmountBAC is the bank-reported account-currency amount, which
        /// may be null. CalculatedAmountBAC is the value set by CalculateAccountCurrencyAmount.
        /// </summary>
        private void FillFinancialStatementItemProperties(BusinessItem biFinancialStatementItem, AccountStatementDataRowBase dataRow)
        {
            biFinancialStatementItem.Properties["FinancialStatementItem_NodeOrder"].Value = dataRow.NodeOrder;
            biFinancialStatementItem.Properties["FinancialStatementItem_EndToEndId"].Value = dataRow.UniqId;
            biFinancialStatementItem.Properties["FinancialStatementItem_Status"].Value = FinancialStatementItemStatus.Open;
            biFinancialStatementItem.Properties["FinancialStatementItem_Currency_ID"].Value = dataRow.AccountCurrencyId;
            biFinancialStatementItem.Properties["FinancialStatementItem_Transaction_Currency_ID"].Value = dataRow.TransactionCurrencyId;
            biFinancialStatementItem.Properties["FinancialStatementItem_Transaction_CurrencyRate"].Value = dataRow.ExchangeRate;
            biFinancialStatementItem.Properties["FinancialStatementItem_Amount"].Value = dataRow.Amount;
            biFinancialStatementItem.Properties["FinancialStatementItem_AmountBAC"].Value = dataRow.AccountCurrencyAmount;
            biFinancialStatementItem.Properties["FinancialStatementItem_CalculatedAmountBAC"].Value = dataRow.CalculatedAccountCurrencyAmount;
            biFinancialStatementItem.Properties["FinancialStatementItem_TransactionCode"].Value = dataRow.BankTransactionCode;
            biFinancialStatementItem.Properties["FinancialStatementItem_BookingDate"].Value = dataRow.BookingDate;
            biFinancialStatementItem.Properties["FinancialStatementItem_ValueDate"].Value = dataRow.ValueDate;
            biFinancialStatementItem.Properties["FinancialStatementItem_CreditDebitType"].Value =
                dataRow.TransactionType == BankTransactionType.Debit
                ? PrimeDataLoader.FinancialStatementCreditDebitCode.Debit
                : PrimeDataLoader.FinancialStatementCreditDebitCode.Credit;
            biFinancialStatementItem.Properties["FinancialStatementItem_AdditionalInfo"].Value = dataRow.AdditionalInfo;
        }

        /// <summary>
        /// Tries an automatic match first: a non-empty IBAN has its formatting cleared and is
        /// looked up. If the IBAN is empty or no account has it, the user is asked to select an
        /// active account that is enabled for any statement import and allowed under the debtors
        /// company role. baId stays 0 when nothing is chosen, which raises a localizable error
        /// naming the IBAN. Permission and ambiguity errors from GetBankAccountByIban pass through
        /// uncaught.
        /// </summary>
        private BankAccount GetOrSelectBankAccountByIban(string iban)
        {
            if (!string.IsNullOrEmpty(iban))
            {
                iban = ContainerFactory.GetItem<IIbanFormatter>().ClearFormat(iban);

                var ba = GetBankAccountByIban(iban);
                if (ba != null)
                    return ba;
            }

            var baId = 0L;
            Portal.GetInteractive<IInteractive>().TrySelectItem(
                Constants.Finance.Objects.BankAccount.Guid,
                ref baId,
                @"(BankAccount_ImportStatementDebitTransactions = 1 OR BankAccount_ImportStatementCreditTransactions = 1 OR BankAccount_ImportAccountStatements = 1)
                AND BankAccount_Active = 1
                AND ([{SQLTemplate.BankAccounts.WhereCompanyAllowROLE(ROLE = Debtors)}])");
            if (baId == 0)
            {
                var ex = new LocalizableException("Iso20022ImportWrongIban", "Failed to found bank account for IBAN: [{Iban}]");
                ex.LocalizableMessage.SetString("Iban", iban);
                throw ex;
            }

            return Loader.LoadBankAccount(baId);
        }

        /// <summary>
        /// The CTE finds every account with exactly this IBAN, whatever its flags. The LEFT JOIN
        /// then yields a matching BankAccount_ID only for accounts that are active, enabled for
        /// import and allowed by the debtors-role template. Example: two accounts share the IBAN
        /// and one passes the filters, so result has two entries, baIds has one, and that account
        /// is loaded.
        /// </summary>
        private BankAccount GetBankAccountByIban(string iban)
        {
            if (string.IsNullOrEmpty(iban))
                throw new ArgumentException(nameof(iban));

            var sql = @"WITH tBankAccount AS (
SELECT BankAccount_ID AS ID, BankAccount_IBAN
FROM terpBankAccounts
WHERE BankAccount_IBAN = " + BW2GlobalModule.CDBStr(iban) + @"
)
SELECT tBankAccount.ID, tBankAccount.BankAccount_IBAN, terpBankAccounts.BankAccount_ID
FROM tBankAccount
LEFT JOIN terpBankAccounts ON tBankAccount.ID = terpBankAccounts.BankAccount_ID
AND (BankAccount_ImportStatementDebitTransactions = 1 OR BankAccount_ImportStatementCreditTransactions = 1 OR BankAccount_ImportAccountStatements = 1)
AND BankAccount_Active = 1
 AND ([{SQLTemplate.BankAccounts.WhereCompanyAllowROLE(ROLE = Debtors)}])";
            sql = Portal.ReplaceSQL(sql);

            var result = Portal.GetTable(sql)
                .GetTableRows()
                .Select(r => new { Id = Convert.ToInt64(r["ID"]), Iban = Convert.ToString(r["BankAccount_IBAN"]), HasPermissions = Convert.ToInt64(r["BankAccount_ID"]) != 0 })
                .ToList();
            // No account with this IBAN returns null, so the caller falls back to user selection.
            if (!result.Any())
                return null;

            // Some accounts exist but none passed the join filters, which raises the permission
            // error below; more than one usable account throws and lists them.
            var baIds = result.Where(x => x.HasPermissions).Select(x => x.Id).ToList();
            if (baIds.Count == 0)
            {
                var ex = new LocalizableException("NoCompanyPermission", "You need [{Role}] company permission to process this action");
                ex.LocalizableMessage.SetString("Role", "debtors");
                throw ex;
            }
            else if (baIds.Count == 1)
                return Loader.LoadBankAccount(baIds.Single());
            else
                throw new InvalidOperationException("IBAN " + iban + " has multiple matching bank accounts: " + string.Join(",", baIds.Select(id => Portal.Cache.GetItemTextShort(id))));
        }

        /// <summary>
        /// Compares the signed sum of non-charge rows and batches with the header total. It returns
        /// a balancing row, or null when there is no total, the sums agree, or the sum cannot be
        /// formed in one currency. Bank-reported account-currency amounts are used when every
        /// non-charge row and batch has one. Otherwise transaction amounts are used, but only if
        /// they are all already in the account currency.
        /// </summary>
        private AccountStatementDataRow TryCreateDifferenceRow(
            AccountStatementData statementHeader,
            AccountStatementRowsData statementRows,
            long bankAccountCurrencyId)
        {
            if (statementHeader.TotalAmount == null)
                return null;

            decimal amountFromRows;
            var nonChargeLines = statementRows.Rows.Where(x => !x.IsCharge).ToList();

            if (nonChargeLines.All(x => x.AccountCurrencyAmount != null)
                && statementRows.Batches.All(x => x.AccountCurrencyAmount != null))
            {
                amountFromRows = nonChargeLines.Sum(x => GetAmountValueWithSign(x.AccountCurrencyAmount.Value, x.TransactionType, x.IsReversal))
                    + statementRows.Batches.Sum(x => GetAmountValueWithSign(x.AccountCurrencyAmount.Value, x.TransactionType, false));
            }
            else if (nonChargeLines.All(x => x.TransactionCurrencyId == bankAccountCurrencyId)
                && statementRows.Batches.All(x => x.TransactionCurrencyId == bankAccountCurrencyId))
            {
                amountFromRows = nonChargeLines.Sum(x => GetAmountValueWithSign(x.Amount, x.TransactionType, x.IsReversal))
                    + statementRows.Batches.Sum(x => GetAmountValueWithSign(x.Amount, x.TransactionType, false));
            }
            else
                return null;

            // The header total is signed with its own TotalAmountType and no reversal flip.
            // Example: a header credit of 100 against a row credit of 120 and a row debit of 30
            // gives 100 - 90, a credit difference of 10.
            var amountFromStatement = GetAmountValueWithSign(statementHeader.TotalAmount.Value, statementHeader.TotalAmountType, false);

            if (amountFromRows == amountFromStatement)
                return null;

            // The new row's NodeOrder is one past the highest among rows and batches, or 1 when
            // both are empty.
            var maxRowNumber = Math.Max(
                statementRows.Rows.Select(x => x.NodeOrder).DefaultIfEmpty(0).Max(),
                statementRows.Batches.Select(x => x.NodeOrder).DefaultIfEmpty(0).Max()) + 1;
            return CreateDifferenceRow(amountFromStatement - amountFromRows, bankAccountCurrencyId, maxRowNumber, statementHeader.Date);
        }

        /// <summary>
        /// Credits are positive and debits negative, and a reversal flips the sign. Example: a
        /// reversed debit of 50 gives 50 * -1 * -1 = 50.
        /// </summary>
        private decimal GetAmountValueWithSign(decimal amount, BankTransactionType transactionType, bool isReversal)
        {
            return
                amount
                * (transactionType == BankTransactionType.Credit ? 1 : -1)
                * (isReversal ? -1 : 1);
        }

        /// <summary>
        /// Builds a plain row, neither charge nor reversal, in the account currency with rate 1.
        /// Its direction comes from the sign and both amounts hold the absolute value, so -7.5
        /// becomes a debit of 7.5. Counterparty and reference fields keep their defaults.
        /// </summary>
        private AccountStatementDataRow CreateDifferenceRow(decimal amount, long currencyId, int rowNumber, DateTime date)
        {
            var result = new AccountStatementDataRow();
            result.TransactionType = amount < 0 ? BankTransactionType.Debit : BankTransactionType.Credit;
            result.BookingDate = date;
            result.ValueDate = date;
            result.AccountCurrencyId = currencyId;
            result.AccountCurrencyAmount = Math.Abs(amount);
            result.TransactionCurrencyId = currencyId;
            result.Amount = Math.Abs(amount);
            result.ExchangeRate = 1;
            result.BankTransactionCode = DifferenceRowCode;
            result.NodeOrder = rowNumber;
            return result;
        }

        /// <summary>
        /// Fills CalculatedAccountCurrencyAmount on every row and batch, including charges and the
        /// difference row, using a single calculator instance.
        /// </summary>
        private void CalculateAccountCurrencyAmounts(AccountStatementRowsData statementLines)
        {
            var currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();
            foreach (var row in statementLines.Rows)
                CalculateAccountCurrencyAmount(row, currencyCalculator);
            foreach (var batch in statementLines.Batches)
                CalculateAccountCurrencyAmount(batch, currencyCalculator);
        }

        /// <summary>
        /// Same-currency lines copy Amount unchanged. Otherwise Amount is converted from
        /// transaction to account currency with the line's own ExchangeRate.
        /// </summary>
        private void CalculateAccountCurrencyAmount(AccountStatementDataRowBase statementLine, ICurrencyCalculator currencyCalculator)
        {
            if (statementLine.AccountCurrencyId == statementLine.TransactionCurrencyId)
                statementLine.CalculatedAccountCurrencyAmount = statementLine.Amount;
            else
                statementLine.CalculatedAccountCurrencyAmount = currencyCalculator.ChangeUsingRate(
                    statementLine.Amount,
                    statementLine.TransactionCurrencyId,
                    statementLine.AccountCurrencyId,
                    statementLine.ExchangeRate);
        }

        /// <summary>
        /// Sums calculated account-currency amounts with debits positive and credits negative, the
        /// reverse of the sign used by GetAmountValueWithSign, and includes charge rows. Example:
        /// row debits of 80 and credits of 50 give 30.
        /// </summary>
        private decimal CalculateTotalAmount(AccountStatementRowsData statementLines)
        {
            return
                statementLines.Rows.Where(x => x.TransactionType == BankTransactionType.Debit).Sum(x => x.CalculatedAccountCurrencyAmount)
                - statementLines.Rows.Where(x => x.TransactionType == BankTransactionType.Credit).Sum(x => x.CalculatedAccountCurrencyAmount)
                + statementLines.Batches.Where(x => x.TransactionType == BankTransactionType.Debit).Sum(x => x.CalculatedAccountCurrencyAmount)
                - statementLines.Batches.Where(x => x.TransactionType == BankTransactionType.Credit).Sum(x => x.CalculatedAccountCurrencyAmount);
        }

        /// <summary>
        /// Starts from the bank account currency and replaces it with the first row's account
        /// currency, or the first batch's when there are no rows; the result must equal the bank
        /// account currency. Only that first line is compared, and with no lines at all the bank
        /// currency is returned.
        /// </summary>
        private long GetFinancialStatementCurrencyId(AccountStatementRowsData statementLines, long bankAccountCurrencyId)
        {
            long currencyId = bankAccountCurrencyId;
            if (statementLines.Rows.Any())
                currencyId = statementLines.Rows.First().AccountCurrencyId;
            else if (statementLines.Batches.Any())
                currencyId = statementLines.Batches.First().AccountCurrencyId;
            if (currencyId != bankAccountCurrencyId)
                throw new ArgumentException(nameof(bankAccountCurrencyId));
            return currencyId;
        }
    }
}
