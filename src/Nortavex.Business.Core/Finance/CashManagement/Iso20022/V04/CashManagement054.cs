/*
 * Turns a deserialized camt.054.001.04 debit/credit notification into account statement data: a
 * header taken from the group header and the first notification, and a list of rows and batches
 * built only from booked entries. ParseStatementRows walks every notification, entry and entry
 * detail, and calls GetRowData for transactions and charges and GetBatchData for batch-like
 * entries. Both row and batch builders share the amount logic: choose the account and transaction
 * currencies, use rate 1 when they match, or else find a rate from declared exchange details or
 * from paired amounts, and throw LocalizableException when none can be found. A single counter,
 * nodeNo, numbers rows and batches in document order across the whole message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Messages.Utils;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V04
{
    /// <summary>
    /// Represents parsed data from CAMT.054.001.04 document.
    /// </summary>
    public class CashManagement054 : AccountStatementParserBase<Iso20022.V04.Camt054.Document>
    {
        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="dataProvider">Data provider.</param>
        public CashManagement054(IDataProvider dataProvider) : base(dataProvider)
        {
        }

        /// <summary>
        /// Namespace
        /// </summary>
        protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04";

        /// <inheritdoc />
        protected override string GetSuitableRootElementName()
        {
            // This and the postfix below are reported to the base class; they match the
            // BkToCstmrDbtCdtNtfctn property of Document and the tail of NameSpace.
            return "BkToCstmrDbtCdtNtfctn";
        }

        /// <inheritdoc />
        protected override string GetSuitableNamespacePostfix()
        {
            return "001.04";
        }

        /// <inheritdoc />
        public override AccountStatementData ParseStatementHeader()
        {
            // Id and Date are read without null checks, so GrpHdr must be present.
            var result = new AccountStatementData
            {
                Id = this.document.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId,
                Date = this.document.BkToCstmrDbtCdtNtfctn.GrpHdr.CreDtTm,
                Type = PaymentStatementType.Camt054,
            };

            // Only the first notification's account is used. Acct.Id.Item is a choice, and only
            // its string form is taken as the IBAN; any other form leaves AccountIban unset.
            // Ntfctn must hold at least one element or this line throws.
            if (this.document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].Acct.Id.Item is string accountIban)
            {
                result.AccountIban = accountIban;
            }

            // A notification carries no balances, so both are cleared explicitly.
            result.OpeningBalance = null;
            result.ClosingBalance = null;

            // Each level is null-conditional, so a missing summary leaves TotalAmount and
            // TotalAmountType unset.
            var totalAmount = this.document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry?.TtlNtries?.TtlNetNtry?.Amt;
            if (totalAmount != null)
            {
                result.TotalAmount = totalAmount;
                // The path is read again without null checks, which holds because a non-null
                // totalAmount means every level above it exists.
                result.TotalAmountType =
                    this.CreditDebitCodeToTransactionType(this.document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry
                        .TtlNtries.TtlNetNtry.CdtDbtInd);
            }

            return result;
        }

        /// <inheritdoc />
        public override AccountStatementRowsData ParseStatementRows()
        {
            // One counter serves rows and batches, starting at 1; for example a batch gets 1, then
            // a transaction row 2 and its charge row 3.
            var nodeNo = 1;
            var rows = new List<AccountStatementDataRow>();
            var batches = new List<AccountStatementDataBatch>();

            // foreach throws if Ntfctn is null; notifications without entries are skipped just
            // below.
            var notifications = this.document.BkToCstmrDbtCdtNtfctn.Ntfctn;
            foreach (Camt054.AccountNotification7 notification in notifications)
            {
                var reportEntries = notification.Ntry;
                if (reportEntries == null)
                {
                    continue;
                }

                for (var i = 0; i < reportEntries.Length; i++)
                {
                    var reportEntry = reportEntries[i];
                    // Pending or informational entries are dropped entirely, with no rows or
                    // batches.
                    if (reportEntry.Sts != Camt054.ReportEntryStatusCode.BOOK)
                    {
                        continue;
                    }

                    var entryDetails = reportEntries[i].NtryDtls;

                    if (entryDetails != null)
                    {
                        foreach (var entryDetail in entryDetails)
                        {
                            // Rows go to the top-level list by default. A batch is created only
                            // when the detail has Btch or the entry has AddtlInfInd and the detail
                            // has no transaction details, so a detail with both Btch and TxDtls
                            // yields plain top-level rows and no batch.
                            AccountStatementDataBatch resultBatch = null;
                            var currentRows = rows;

                            if (entryDetail.Btch != null || reportEntry.AddtlInfInd != null)
                            {
                                if (entryDetail.TxDtls == null)
                                {
                                    resultBatch = this.GetBatchData(entryDetail.Btch, reportEntry);
                                    resultBatch.NodeOrder = nodeNo;
                                    nodeNo++;
                                    batches.Add(resultBatch);
                                    currentRows = resultBatch.Rows;
                                }
                            }

                            var transactions = entryDetail.TxDtls;
                            if (transactions != null)
                            {
                                foreach (var transaction in transactions)
                                {
                                    // Each transaction becomes one row, followed at once by one
                                    // row per charge record, each taking the next node number.
                                    var row = this.GetRowData(transaction, reportEntry);
                                    row.NodeOrder = nodeNo;
                                    nodeNo++;
                                    currentRows.Add(row);

                                    if (transaction.Chrgs != null && transaction.Chrgs.Rcrd != null)
                                    {
                                        foreach (var charge in transaction.Chrgs.Rcrd)
                                        {
                                            row = this.GetRowData(charge, reportEntry);
                                            row.NodeOrder = nodeNo;
                                            nodeNo++;
                                            currentRows.Add(row);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // An entry without details yields a batch built from entry fields alone,
                        // and only when AddtlInfInd is set; otherwise it leaves no trace.
                        if (reportEntry.AddtlInfInd != null)
                        {
                            var batch = this.GetBatchData(null, reportEntry);
                            batch.NodeOrder = nodeNo;
                            nodeNo++;
                            batches.Add(batch);
                        }
                    }
                }
            }

            return new AccountStatementRowsData {Rows = rows, Batches = batches};
        }

        /// <summary>
        /// Direction, dates, bank code and additional info come from the entry; references,
        /// remittance and parties come from the transaction. The direction is the entry's
        /// CdtDbtInd, not any per-transaction indicator.
        /// </summary>
        private AccountStatementDataRow GetRowData(Camt054.EntryTransaction4 transaction, Camt054.ReportEntry4 reportEntry)
        {
            var resultRow = new AccountStatementDataRow();
            resultRow.TransactionType = this.CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);

            if (transaction.Refs != null)
            {
                resultRow.UniqId = transaction.Refs.EndToEndId;
            }

            if (reportEntry.BookgDt != null)
            {
                resultRow.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                resultRow.ValueDate = reportEntry.ValDt.Item;
            }

            this.LoadTransactionAmountAndCurrencyData(transaction, reportEntry, resultRow);

            if (transaction.RmtInf != null)
            {
                // Only the first structured remittance element is read.
                if (transaction.RmtInf.Strd != null && transaction.RmtInf.Strd[0] != null && transaction.RmtInf.Strd[0].CdtrRefInf != null)
                {
                    resultRow.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
                    resultRow.CreditorReferenceInformationType = this.GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
                    resultRow.AdditionalCreditorReferenceInformation = this.GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
                }

                if (transaction.RmtInf.Ustrd != null)
                {
                    // Unstructured lines are joined with no separator, so "INV 12" and "34" become
                    // "INV 1234".
                    var refSbuilder = new System.Text.StringBuilder();
                    for (var i = 0; i < transaction.RmtInf.Ustrd.Length; i++)
                    {
                        refSbuilder.Append(transaction.RmtInf.Ustrd[i]);
                    }

                    resultRow.UnstructuredCreditorReferenceInformation = refSbuilder.ToString();
                }
            }

            resultRow.BankTransactionCode = this.GetBankTransactionCode(reportEntry.BkTxCd);

            if (transaction.RltdPties != null)
            {
                if (transaction.RltdPties.Dbtr != null)
                {
                    resultRow.DebtorName = transaction.RltdPties.Dbtr.Nm;
                    if (transaction.RltdPties.Dbtr.PstlAdr != null)
                    {
                        resultRow.DebtorAddress = this.GetAddress(transaction.RltdPties.Dbtr.PstlAdr);
                    }
                }

                if (transaction.RltdPties.Cdtr != null)
                {
                    resultRow.CreditorName = transaction.RltdPties.Cdtr.Nm;
                    if (transaction.RltdPties.Cdtr.PstlAdr != null)
                    {
                        resultRow.CreditorAddress = this.GetAddress(transaction.RltdPties.Cdtr.PstlAdr);
                    }
                }
            }

            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
            // IsReversal stays false unless the indicator was present in the XML.
            resultRow.IsReversal = reportEntry.RvslIndSpecified ? reportEntry.RvslInd : false;
            return resultRow;
        }

        /// <summary>
        /// The account currency is the entry amount's currency, and the account-currency amount is
        /// the transaction's counter value. For example, a CHF entry with a transaction InstdAmt of
        /// 100 EUR gives transaction currency EUR and Amount 100; the currencies differ, so a rate
        /// must be found or the import fails.
        /// </summary>
        private void LoadTransactionAmountAndCurrencyData(Camt054.EntryTransaction4 transaction, Camt054.ReportEntry4 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = this.GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;

            decimal resultRowAmount;

            var transactionAmountDetails = this.LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
            if (transactionAmountDetails != null)
            {
                resultRow.TransactionCurrencyId = this.GetCurrencyId(transactionAmountDetails.Amt.Ccy);
                resultRowAmount = transactionAmountDetails.Amt.Value;
            } else
            {
                resultRow.TransactionCurrencyId = this.GetCurrencyId(transaction.Amt.Ccy);
                resultRowAmount = transaction.Amt.Value;
            }

            resultRow.Amount = resultRowAmount;

            // With equal currencies the rate is 1, and a counter value, when present, replaces the
            // amount chosen above.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                if (resultRow.AccountCurrencyAmount != null)
                {
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
                }

                return;
            }

            // The account currency is the target and the transaction currency is the source of the
            // rate.
            var exchangeRate = this.LoadExchangeRate(transaction, reportEntry, transactionAmountDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
                return;
            }

            // An entry in a foreign currency with no rate cannot be imported.
            throw new LocalizableException("FinancialStatementParseNoExchangeRate",
                "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
        }

        /// <summary>
        /// Entry-level counterpart of the transaction version, used for batches; it reads only the
        /// entry's own AmtDtls and passes a null transaction to the rate lookup.
        /// </summary>
        private void LoadBatchAmountAndCurrencyData(Camt054.ReportEntry4 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = this.GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;

            var entryDetails = this.LoadEntryAmountAndCurrency(reportEntry);
            if (entryDetails != null)
            {
                resultRow.TransactionCurrencyId = this.GetCurrencyId(entryDetails.Amt.Ccy);
                resultRow.Amount = entryDetails.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = this.GetCurrencyId(reportEntry.Amt.Ccy);
                resultRow.Amount = reportEntry.Amt.Value;
            }

            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                if (resultRow.AccountCurrencyAmount != null)
                {
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
                }

                return;
            }

            var exchangeRate = this.LoadExchangeRate(null, reportEntry, entryDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
                return;
            }

            throw new LocalizableException("FinancialStatementParseNoExchangeRate",
                "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
        }

        /// <summary>
        /// Debits prefer the instructed amount and fall back to the transaction amount; credits
        /// look only at TxAmt. Returns null when no candidate exists, and the caller then uses
        /// transaction.Amt.
        /// </summary>
        private Camt054.AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(Camt054.CreditDebitCode creditDebitCode, Camt054.EntryTransaction4 transaction)
        {
            var result = (creditDebitCode == Camt054.CreditDebitCode.DBIT)
                    ? new[] {transaction?.AmtDtls?.InstdAmt, transaction?.AmtDtls?.TxAmt}
                    : new[] {transaction?.AmtDtls?.TxAmt};

            return result.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// Only the entry's instructed amount is considered; null sends the caller to
        /// reportEntry.Amt.
        /// </summary>
        private Camt054.AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(Camt054.ReportEntry4 reportEntry)
        {
            return new[] {reportEntry?.AmtDtls?.InstdAmt}.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// First tries amount details that declare an exchange with exactly this target and source,
        /// checking the chosen details first and then transaction and entry details in fixed order.
        /// Failing that, it derives a rate from plain amounts. reportEntry itself is dereferenced
        /// without a null check, so it must be set.
        /// </summary>
        private decimal? LoadExchangeRate(Camt054.EntryTransaction4 transaction, Camt054.ReportEntry4 reportEntry, Camt054.AmountAndCurrencyExchangeDetails3 transactionAmountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            var result = new[]
            {
                transactionAmountDetails,
                transaction?.AmtDtls?.CntrValAmt,
                transaction?.AmtDtls?.InstdAmt,
                transaction?.AmtDtls?.TxAmt,
                reportEntry.AmtDtls?.CntrValAmt,
                reportEntry.AmtDtls?.InstdAmt,
                reportEntry.AmtDtls?.TxAmt
            }
                .Where(x => x != null)
                .FirstOrDefault(x => this.ContainsExchangeRate(x, targetCurrencyId, sourceCurrencyId));

            if (result != null)
            {
                // ContainsExchangeRate has already required CcyXchg, so this returns the declared
                // rate of the first match.
                return result?.CcyXchg?.XchgRate;
            }

            // The entry amount joins the candidates only in the batch path, where transaction is
            // null. For example, transaction Amt 100 EUR and counter value 95 CHF with account CHF
            // give 95 / 100 = 0.95.
            var amountDetails = new[] { transaction?.Amt, transactionAmountDetails?.Amt, transaction?.AmtDtls?.CntrValAmt?.Amt, transaction?.AmtDtls?.InstdAmt?.Amt, transaction?.AmtDtls?.TxAmt?.Amt,
                transaction == null ? reportEntry.Amt : null }
                .Where(x => x != null);

            return this.CalculateExchangeRateFromAmounts(amountDetails, targetCurrencyId, sourceCurrencyId);
        }

        /// <summary>
        /// A source currency is required; the target falls back to the amount's own currency when
        /// TrgtCcy is absent. Direction must match exactly, so a reversed EUR/CHF pair does not
        /// count.
        /// </summary>
        private bool ContainsExchangeRate(Camt054.AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            if (amountDetails == null || amountDetails.CcyXchg?.SrcCcy == null)
            {
                return false;
            }

            var currency = amountDetails.CcyXchg.TrgtCcy ?? amountDetails.Amt.Ccy;
            if (currency == null)
            {
                return false;
            }

            return this.GetCurrencyId(currency) == targetCurrencyId && this.GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId;
        }

        /// <summary>
        /// Takes the first amount in each currency and divides target by source; returns null when
        /// either is missing or the source is zero, which avoids division by zero.
        /// </summary>
        private decimal? CalculateExchangeRateFromAmounts(IEnumerable<Camt054.ActiveOrHistoricCurrencyAndAmount> amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            var targetAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && this.GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;
            var sourceAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && this.GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;

            if (targetAmount == null || sourceAmount == null || sourceAmount == 0)
            {
                return null;
            }

            return targetAmount / sourceAmount;
        }

        /// <summary>
        /// batch may be null when an entry without details is turned into a batch. Direction comes
        /// from the batch when it specifies one, else from the entry.
        /// </summary>
        private AccountStatementDataBatch GetBatchData(Camt054.BatchInformation2 batch, Camt054.ReportEntry4 reportEntry)
        {
            var resultBatch = new AccountStatementDataBatch();

            if (batch != null && batch.CdtDbtIndSpecified)
            {
                resultBatch.TransactionType = this.CreditDebitCodeToTransactionType(batch.CdtDbtInd);
            }
            else
            {
                resultBatch.TransactionType = this.CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
            }

            if (batch != null)
            {
                // The payment information id is preferred, with the message id as fallback.
                if (batch.PmtInfId != null)
                {
                    resultBatch.UniqId = batch.PmtInfId;
                }
                else if (batch.MsgId != null)
                {
                    resultBatch.UniqId = batch.MsgId;
                }

                if (batch.NbOfTxs != null)
                {
                    // NbOfTxs is text in the schema; a value that does not parse leaves
                    // NumberOfTransactions unset instead of failing.
                    if (int.TryParse(batch.NbOfTxs, out var nbOfTxs))
                    {
                        resultBatch.NumberOfTransactions = nbOfTxs;
                    }
                }
            }

            if (reportEntry.BookgDt != null)
            {
                resultBatch.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                resultBatch.ValueDate = reportEntry.ValDt.Item;
            }

            // A batch has no transaction of its own, so its amounts and currencies come from the
            // entry.
            this.LoadBatchAmountAndCurrencyData(reportEntry, resultBatch);

            resultBatch.BankTransactionCode = this.GetBankTransactionCode(reportEntry.BkTxCd);
            resultBatch.AdditionalInfo = reportEntry.AddtlNtryInf;

            if (reportEntry.AddtlInfInd != null && reportEntry.AddtlInfInd.MsgId != null)
            {
                resultBatch.MessageId = reportEntry.AddtlInfInd.MsgId;
            }

            return resultBatch;
        }

        /// <summary>
        /// Charge rows have no direction of their own by default, so an unspecified indicator means
        /// Debit.
        /// </summary>
        private AccountStatementDataRow GetRowData(Camt054.ChargesRecord2 charge, Camt054.ReportEntry4 reportEntry)
        {
            var resultRow = new AccountStatementDataRow();

            if (charge.CdtDbtIndSpecified)
            {
                resultRow.TransactionType = this.CreditDebitCodeToTransactionType(charge.CdtDbtInd);
            }
            else
            {
                resultRow.TransactionType = BankTransactionType.Debit;
            }

            if (reportEntry.BookgDt != null)
            {
                resultRow.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                resultRow.ValueDate = reportEntry.ValDt.Item;
            }

            // A charge is treated as being in account currency at rate 1, using the charge's own
            // currency without comparing it to the entry's. When Amt is missing, all amount fields
            // stay unset.
            if (charge.Amt != null)
            {
                resultRow.Amount = charge.Amt.Value;
                resultRow.AccountCurrencyAmount = resultRow.Amount;
                resultRow.AccountCurrencyId = this.GetCurrencyId(charge.Amt.Ccy);
                resultRow.TransactionCurrencyId = resultRow.AccountCurrencyId;
                resultRow.ExchangeRate = 1m;
            }

            // The charge type is passed so that its identifier is added to the bank code.
            resultRow.BankTransactionCode = this.GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);
            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
            resultRow.IsCharge = true;

            return resultRow;
        }

        /// <summary>
        /// Family code and sub-family code are joined with no separator, and a generic charge type
        /// Id is added after a space. For example, "RCDT" and "ESCT" with charge Id "X1" give
        /// "RCDTESCT X1". Null when Domn is absent; bkTxCd itself must be non-null.
        /// </summary>
        private string GetBankTransactionCode(Camt054.BankTransactionCodeStructure4 bkTxCd, Camt054.ChargeType3Choice tp = null)
        {
            if (bkTxCd.Domn == null)
            {
                return null;
            }

            var result = $"{bkTxCd.Domn.Fmly.Cd}{bkTxCd.Domn.Fmly.SubFmlyCd}";
            if (tp != null && tp.Item != null && tp.Item is Camt054.GenericIdentification3 genericIdentification3)
            {
                result += $" {genericIdentification3.Id}";
            }

            return result;
        }

        /// <summary>
        /// Parts are taken in the order country, town, postcode, street, building. Empty parts are
        /// skipped and the rest joined with ", ", for example "CH, Bern, 3000, Marktgasse, 5", then
        /// passed to Truncate with a limit of 250.
        /// </summary>
        private string GetAddress(Camt054.PostalAddress6 pstlAdr)
        {
            var addressLines = new List<string>();

            if (!string.IsNullOrEmpty(pstlAdr.Ctry))
            {
                addressLines.Add(pstlAdr.Ctry);
            }

            if (!string.IsNullOrEmpty(pstlAdr.TwnNm))
            {
                addressLines.Add(pstlAdr.TwnNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.PstCd))
            {
                addressLines.Add(pstlAdr.PstCd);
            }

            if (!string.IsNullOrEmpty(pstlAdr.StrtNm))
            {
                addressLines.Add(pstlAdr.StrtNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.BldgNb))
            {
                addressLines.Add(pstlAdr.BldgNb);
            }

            return PaymentGeneratorUtils.Truncate(string.Join(", ", addressLines), 250);
        }

        /// <summary>
        /// Any code other than CRDT maps to Debit.
        /// </summary>
        private BankTransactionType CreditDebitCodeToTransactionType(Camt054.CreditDebitCode code)
        {
            if (code == Camt054.CreditDebitCode.CRDT)
            {
                return BankTransactionType.Credit;
            }

            return BankTransactionType.Debit;
        }

        /// <summary>
        /// A string item is matched case-insensitively against "QRR" and "ISR Reference", and any
        /// other string stays Unknown. A non-string item is cast to DocumentType3Code, and only
        /// SCOR is recognised.
        /// </summary>
        private CreditorReferenceType GetCreditorReferenceCode(Camt054.CreditorReferenceInformation2 cri)
        {
            var result = CreditorReferenceType.Unknown;
            if (cri.Tp != null && cri.Tp.CdOrPrtry != null && cri.Tp.CdOrPrtry.Item != null)
            {
                if (cri.Tp.CdOrPrtry.Item is string)
                {
                    var refType = cri.Tp.CdOrPrtry.Item as string;
                    if ("QRR".Equals(refType, StringComparison.InvariantCultureIgnoreCase))
                    {
                        result = CreditorReferenceType.Qr;
                    }
                    else if ("ISR Reference".Equals(refType, StringComparison.InvariantCultureIgnoreCase))
                    {
                        result = CreditorReferenceType.Isr;
                    }
                }
                else if ((Camt054.DocumentType3Code)cri.Tp.CdOrPrtry.Item == Camt054.DocumentType3Code.SCOR)
                {
                    result = CreditorReferenceType.Scor;
                }
            }

            return result;
        }

        private string GetAdditionalCreditorReferenceCode(Camt054.StructuredRemittanceInformation9 sri)
        {
            // It is possible to store more than one Addtl
            if (sri.AddtlRmtInf != null && sri.AddtlRmtInf.Length > 0)
            {
                // Entries are joined with single spaces; an absent or empty array gives null.
                return string.Join(" ", sri.AddtlRmtInf);
            }

            return null;
        }
    }
}
