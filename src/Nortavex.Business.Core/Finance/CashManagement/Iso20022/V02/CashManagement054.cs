/*
 * Turns a camt.054 debit/credit notification, read from the inherited `document`, into statement
 * header data and into statement rows and batches. ParseStatementHeader uses the group header and
 * the first notification only. ParseStatementRows walks every notification, then its entries,
 * entry details, transactions and charges, and numbers every row and batch it emits with one
 * running counter. Amounts, currencies and exchange rates come from two loaders that try an
 * explicit exchange rate first and then a ratio of two amounts. They throw a LocalizableException
 * when no amount or rate can be determined.
 */
namespace Nortavex.Business.Finance.CashManagement.Iso20022.V02
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using Nortavex.Business.Finance.CashManagement.Iso20022.V02.Camt054;
    using Nortavex.Business.Finance.Messages.Utils;

    /// <summary>
    /// Represents "camt.054.001.02.xsd"
    /// </summary>
    public class CashManagement054 : AccountStatementParserBase<Document>
    {
        /// <summary>
        /// Constructor for Camt054
        /// </summary>
        /// <param name="dataProvider">See <see cref="IDataProvider"/></param>
        public CashManagement054(IDataProvider dataProvider)
            : base(dataProvider)
        {
        }

        /// <summary>
        /// Name space of camt.054.001.02.xsd underlying file
        /// </summary>
        protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.054.001.02";

        /// <summary>
        /// Returns "BkToCstmrDbtCdtNtfctn", required by base class for deserialization
        /// </summary>
        /// <returns>Root element name</returns>
        protected override string GetSuitableRootElementName() => "BkToCstmrDbtCdtNtfctn";

        /// <summary>
        /// Returns "001.02"
        /// </summary>
        /// <returns>Name space postfix</returns>
        protected override string GetSuitableNamespacePostfix() => "001.02";

        /// <summary>
        /// See <see cref="IAccountStatementParser.ParseStatementHeader"/>
        /// </summary>
        /// <returns>See <see cref="IAccountStatementParser.ParseStatementHeader"/></returns>
        public override AccountStatementData ParseStatementHeader()
        {
            // Id and Date come from the group header, and the type is always Camt054 whatever the
            // content.
            AccountStatementData resultData = new AccountStatementData
            {
                Id = document.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId,
                Date = document.BkToCstmrDbtCdtNtfctn.GrpHdr.CreDtTm,
                Type = PaymentStatementType.Camt054
            };
            // Only the first notification's account is read. The IBAN is set only when the account
            // identification choice holds a string; any other choice type leaves AccountIban
            // unset.
            if (document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].Acct.Id.Item is string accountIban)
            {
                resultData.AccountIban = accountIban;
            }

            // Balances are left null on purpose. Nothing in the document is read for opening or
            // closing balances, unlike the totals below.
            resultData.OpeningBalance = null;
            resultData.ClosingBalance = null;

            // The null-conditional chain yields null when the summary, the total entries or the
            // net amount is missing, and the total fields are then left unset.
            decimal? totalAmount = document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry?.TtlNtries?.TtlNetNtryAmt;
                
            if (totalAmount.HasValue)
            {
                resultData.TotalAmount = totalAmount.Value;
                // The direction is taken from the summary's own indicator. Any value other than
                // CRDT becomes Debit.
                resultData.TotalAmountType =
                    CreditDebitCodeToTransactionType(document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry.TtlNtries.CdtDbtInd);
            }

            return resultData;
        }

        /// <summary>
        /// See <see cref="IAccountStatementParser.ParseStatementRows"/>
        /// </summary>
        /// <returns>See <see cref="IAccountStatementParser.ParseStatementRows"/></returns>
        public override AccountStatementRowsData ParseStatementRows()
        {
            // This one counter is shared by top-level rows, charge rows and batches, in document
            // order, starting at 1. For example, a first entry whose detail holds only batch data
            // gets 1. A next entry with two transactions, the first carrying one charge, gives 2
            // (transaction), 3 (its charge) and 4 (second transaction).
            int nodeOrder = 1;
            List<AccountStatementDataRow> rows = new List<AccountStatementDataRow>();
            List<AccountStatementDataBatch> batches = new List<AccountStatementDataBatch>();
            // Unlike the header, every notification is walked, not just the first.
            foreach (AccountNotification2 notification in document.BkToCstmrDbtCdtNtfctn.Ntfctn)
            {
                if (notification.Ntry != null)
                {
                    foreach (ReportEntry2 entry in notification.Ntry)
                    {
                        // Entries whose status is not BOOK are skipped entirely and consume no
                        // NodeOrder.
                        if (entry.Sts == EntryStatus1Code.BOOK)
                        {
                            if (entry.NtryDtls != null)
                            {
                                foreach (EntryDetails1 entryDetail in entry.NtryDtls)
                                {
                                    // By default, rows go into the top-level list. The container
                                    // changes only when this detail is turned into a batch.
                                    AccountStatementDataBatch batchContainer = null;
                                    List<AccountStatementDataRow> currentContainer = rows;
                                    if (entryDetail.Btch != null || entry.AddtlInfInd != null)
                                    {
                                        // A detail becomes a batch only when it has batch info or
                                        // its entry has an additional-info indicator, and it has
                                        // no transaction details. With transaction details
                                        // present, the transactions become top-level rows even if
                                        // batch info exists.
                                        if (entryDetail.TxDtls == null)
                                        {
                                            // A batch is numbered before any rows that follow it,
                                            // so its NodeOrder is lower than theirs.
                                            batchContainer = GetBatchData(entryDetail.Btch, entry);
                                            batchContainer.NodeOrder = nodeOrder;
                                            nodeOrder++;
                                            batches.Add(batchContainer);
                                            currentContainer = batchContainer.Rows;
                                        }
                                    }

                                    if (entryDetail.TxDtls != null)
                                    {
                                        foreach (EntryTransaction2 transaction in entryDetail.TxDtls)
                                        {
                                            // Each transaction row is followed directly by its
                                            // charge rows, each taking the next counter value.
                                            AccountStatementDataRow row = GetRowData(transaction, entry);
                                            row.NodeOrder = nodeOrder;
                                            nodeOrder++;
                                            currentContainer.Add(row);
                                            // A null or empty charges array adds no charge rows.
                                            if (transaction.Chrgs != null && transaction.Chrgs.Length != 0)
                                            {
                                                foreach (ChargesInformation6 charge in transaction.Chrgs)
                                                {
                                                    AccountStatementDataRow chargeRow =
                                                        GetRowData(charge, entry);
                                                    chargeRow.NodeOrder = nodeOrder;
                                                    nodeOrder++;
                                                    currentContainer.Add(chargeRow);
                                                }
                                            }
                                        }
                                    }
                                }}
                            else if (entry.AddtlInfInd!=null)
                            {
                                // An entry with no details but with an additional-info indicator
                                // still yields a batch, built from the entry alone. An entry with
                                // neither produces nothing.
                                AccountStatementDataBatch batchContainer = GetBatchData(null, entry);
                                batchContainer.NodeOrder = nodeOrder;
                                nodeOrder++;
                                batches.Add(batchContainer);
                            }
                        }
                    }
                }
            }

            return new AccountStatementRowsData
            {
                Rows = rows,
                Batches = batches
            };
        }

        /// <summary>
        /// Builds one row from a transaction. Direction, dates, bank transaction code, additional
        /// info and the reversal flag come from the enclosing entry, not from the transaction.
        /// </summary>
        private AccountStatementDataRow GetRowData(EntryTransaction2 transaction, ReportEntry2 reportEntry)
        {
            AccountStatementDataRow resultRow = new AccountStatementDataRow();

            resultRow.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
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

            // Can throw when no transaction amount or no usable exchange rate is found. That
            // aborts the whole ParseStatementRows call.
            LoadTransactionAmountAndCurrencyData(transaction, reportEntry, resultRow);

            if (transaction.RmtInf != null)
            {
                // Only the first structured remittance element is read; any further ones are
                // ignored.
                if (transaction.RmtInf.Strd != null && transaction.RmtInf.Strd[0] != null &&
                    transaction.RmtInf.Strd[0].CdtrRefInf != null)
                {
                    resultRow.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
                    resultRow.CreditorReferenceInformationType =
                        GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
                    resultRow.AdditionalCreditorReferenceInformation = GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
                }

                if (transaction.RmtInf.Ustrd != null)
                {
                    // Unstructured lines are joined with no separator, so ["AB", "CD"] becomes
                    // "ABCD".
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < transaction.RmtInf.Ustrd.Length; i++)
                    {
                        sb.Append(transaction.RmtInf.Ustrd[i]);
                    }

                    resultRow.UnstructuredCreditorReferenceInformation = sb.ToString();
                }
            }

            // BkTxCd is dereferenced without a null check, so the entry must carry a bank
            // transaction code.
            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

            if (transaction.RltdPties != null)
            {
                if (transaction.RltdPties.Dbtr != null)
                {
                    resultRow.DebtorName = transaction.RltdPties.Dbtr.Nm;
                    if (transaction.RltdPties.Dbtr.PstlAdr != null)
                    {
                        resultRow.DebtorAddress = GetAddress(transaction.RltdPties.Dbtr.PstlAdr);
                    }
                }

                if (transaction.RltdPties.Cdtr != null)
                {
                    resultRow.CreditorName = transaction.RltdPties.Cdtr.Nm;
                    if (transaction.RltdPties.Cdtr.PstlAdr != null)
                    {
                        resultRow.CreditorAddress = GetAddress(transaction.RltdPties.Cdtr.PstlAdr);
                    }
                }
            }
                

            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;

            // IsReversal is true only when the indicator was both present in the XML and set to
            // true.
            resultRow.IsReversal = reportEntry.RvslIndSpecified && reportEntry.RvslInd;

            return resultRow;
        }

        /// <summary>
        /// The account currency is the entry amount's currency, and the account-currency amount is
        /// the transaction's counter-value amount, if any. The transaction amount and currency come
        /// from LoadTransactionAmountAndCurrency. The rate uses the account currency as target and
        /// the transaction currency as source.
        /// </summary>
        private void LoadTransactionAmountAndCurrencyData(EntryTransaction2 transaction, ReportEntry2 reportEntry,
            AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;

            AmountAndCurrencyExchangeDetails3 transactionAmountAndCurrency =
                LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
            if (transactionAmountAndCurrency != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmountAndCurrency.Amt.Ccy);
                resultRow.Amount = transactionAmountAndCurrency.Amt.Value;
            }
            else
            {
                throw new LocalizableException("FinancialStatementParseNoTransactionAmount", "Financial statement can not be imported, because transaction amount can not be definately determined");
            }

            // With equal currencies, the rate is 1 and the counter-value amount, when present,
            // replaces the amount picked above.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                if (resultRow.AccountCurrencyAmount != null)
                {
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
                }

                return;
            }

            // Example: entry in EUR, transaction InstdAmt USD 110 and CntrValAmt EUR 100, with no
            // exchange block. The fallback divides EUR 100 by USD 110, which gives about 0.909.
            decimal? exchangeRate = LoadExchangeRate(transaction, reportEntry, transactionAmountAndCurrency,
                resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);

            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
            }
            else
            {
                throw new LocalizableException("FinancialStatementParseNoExchangeRate", "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
            }
        }

        /// <summary>
        /// Same flow as the transaction version, but amounts come from the entry itself. A missing
        /// instructed amount falls back to the entry amount instead of throwing.
        /// </summary>
        private void LoadBatchAmountAndCurrencyData(ReportEntry2 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;

            AmountAndCurrencyExchangeDetails3 transactionAmountAndCurrency = LoadEntryAmountAndCurrency(reportEntry);
            if (transactionAmountAndCurrency != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmountAndCurrency.Amt.Ccy);
                resultRow.Amount = transactionAmountAndCurrency.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
                resultRow.Amount = reportEntry.Amt.Value;
            }

            // Unlike the transaction version, the amount is not replaced by the counter-value
            // amount when the currencies match.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                return;
            }

            decimal? exchangeRate = LoadExchangeRate(null, reportEntry, transactionAmountAndCurrency,
                resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);

            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
            }
            else
            {
                throw new LocalizableException("FinancialStatementParseNoExchangeRate", "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
            }
        }

        /// <summary>
        /// Picks the first non-null of two amount details. Debits prefer the instructed amount over
        /// the transaction amount, while credits prefer the transaction amount. With a null
        /// transaction, both are null and the result is null.
        /// </summary>
        private AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(CreditDebitCode creditDebitCode,
            EntryTransaction2 transaction)
        {
            IEnumerable<AmountAndCurrencyExchangeDetails3> transactionCurrencyValues;

            if (creditDebitCode == CreditDebitCode.DBIT)
            {
                transactionCurrencyValues = new[]
                {
                    transaction?.AmtDtls?.InstdAmt, transaction?.AmtDtls?.TxAmt
                };
            }
            else
            {
                transactionCurrencyValues = new[]
                {
                    transaction?.AmtDtls?.TxAmt, transaction?.AmtDtls?.InstdAmt
                };
            }
            return transactionCurrencyValues.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// Only the entry's instructed amount is a candidate, so the result is null when it is
        /// absent.
        /// </summary>
        private AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(ReportEntry2 reportEntry)
        {
            IEnumerable<AmountAndCurrencyExchangeDetails3> transactionCurrencyValues = new[]
            {
                reportEntry?.AmtDtls?.InstdAmt
            };

            return transactionCurrencyValues.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// Candidates are tried in this order: the chosen amount, the transaction's counter-value,
        /// instructed and transaction amounts, then the same three at entry level. The first one
        /// whose exchange block matches the target and source currencies supplies its rate.
        /// </summary>
        private decimal? LoadExchangeRate(EntryTransaction2 transaction, ReportEntry2 reportEntry,
            AmountAndCurrencyExchangeDetails3 transactionAmountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            AmountAndCurrencyExchangeDetails3[] allValues =
            {
                transactionAmountDetails, transaction?.AmtDtls?.CntrValAmt, transaction?.AmtDtls?.InstdAmt,
                transaction?.AmtDtls?.TxAmt, reportEntry.AmtDtls?.CntrValAmt,
                reportEntry.AmtDtls?.InstdAmt, reportEntry.AmtDtls?.TxAmt
            };
            AmountAndCurrencyExchangeDetails3 result = allValues.Where(x => x != null)
                .FirstOrDefault(x => ContainsExchangeRate(x, targetCurrencyId, sourceCurrencyId));
            if (result != null)
            {
                // A matching block may still lack XchgRate. In that case null is returned here,
                // and the amount-ratio fallback below is not tried.
                return result?.CcyXchg?.XchgRate;
            }

            // Fallback: derive the rate from two amounts. Transaction-level amounts are used
            // here; for a batch, where transaction is null, the chosen amount is set against the
            // entry amount.
            ActiveOrHistoricCurrencyAndAmount[] allValues2 =
            {
                transactionAmountDetails?.Amt,
                transaction?.AmtDtls?.CntrValAmt?.Amt,
                transaction?.AmtDtls?.InstdAmt?.Amt,
                transaction?.AmtDtls?.TxAmt?.Amt,
                transaction == null ? reportEntry.Amt : null
            };
            // Nulls are dropped, so CalculateExchangeRateFromAmounts only sees present amounts,
            // still in the order listed.
            IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails = allValues2.Where(x => x != null);

            return CalculateExchangeRateFromAmounts(amountDetails, targetCurrencyId, sourceCurrencyId);
        }

        /// <summary>
        /// A block matches only when it names a source currency. The target currency falls back to
        /// the amount's own currency, so Amt in EUR with SrcCcy USD and no TrgtCcy matches target
        /// EUR and source USD.
        /// </summary>
        private bool ContainsExchangeRate(AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId,
            long sourceCurrencyId)
        {
            if (amountDetails == null || amountDetails.CcyXchg?.SrcCcy == null)
            {
                return false;
            }

            string trgtCcy = amountDetails.CcyXchg.TrgtCcy ?? amountDetails.Amt.Ccy;
            if (trgtCcy == null)
            {
                return false;
            }

            return GetCurrencyId(trgtCcy) == targetCurrencyId
                   && GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId;
        }

        /// <summary>
        /// Uses the first amount found in each currency and returns target divided by source. For
        /// example, EUR 100 against USD 125 gives 0.8. A missing amount in either currency, or a
        /// zero source amount, yields null, which the callers turn into an exception.
        /// </summary>
        private decimal? CalculateExchangeRateFromAmounts(
            IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            decimal? targetAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;
            decimal? sourceAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;
            if (targetAmount == null || sourceAmount == null || sourceAmount == 0)
            {
                return null;
            }

            if (!(targetAmount.HasValue & sourceAmount.HasValue))
            {
                return null;
            }

            return targetAmount.GetValueOrDefault() / sourceAmount.GetValueOrDefault();
        }

        /// <summary>
        /// Builds a batch from optional batch info plus its entry. Batch info, when present, takes
        /// precedence for direction and identity; dates, amounts, bank code and additional info
        /// always come from the entry.
        /// </summary>
        private AccountStatementDataBatch GetBatchData(BatchInformation2 batch, ReportEntry2 reportEntry)
        {
            AccountStatementDataBatch resultData = new AccountStatementDataBatch();

            // The batch's indicator is used only when flagged as specified; otherwise, the entry's
            // indicator decides.
            if (batch != null && batch.CdtDbtIndSpecified)
            {
                resultData.TransactionType = CreditDebitCodeToTransactionType(batch.CdtDbtInd);
            }
            else
            {
                resultData.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
            }

            if (batch != null)
            {
                // The payment information id is preferred over the message id. With neither
                // present, UniqId stays unset.
                if (batch.PmtInfId != null)
                {
                    resultData.UniqId = batch.PmtInfId;
                }
                else if (batch.MsgId != null)
                {
                    resultData.UniqId = batch.MsgId;
                }

                // A count that does not parse as an int, such as "12a", leaves
                // NumberOfTransactions unset instead of failing.
                if (batch.NbOfTxs != null && int.TryParse(batch.NbOfTxs, out int count))
                {
                    resultData.NumberOfTransactions = count;
                }
            }

            if (reportEntry.BookgDt != null)
            {
                resultData.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                resultData.ValueDate = reportEntry.ValDt.Item;
            }

            // Unlike the transaction loader, this can throw only for a missing exchange rate,
            // never for a missing amount.
            LoadBatchAmountAndCurrencyData(reportEntry, resultData);

            resultData.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);
            resultData.AdditionalInfo = reportEntry.AddtlNtryInf;

            // MessageId is copied from the additional-info indicator, so batches created for such
            // entries carry the referenced message id.
            if (reportEntry.AddtlInfInd != null && reportEntry.AddtlInfInd.MsgId != null)
            {
                resultData.MessageId = reportEntry.AddtlInfInd.MsgId;
            }

            return resultData;
        }

        /// <summary>
        /// Builds a row for one charge, marked IsCharge. Dates, bank code and additional info come
        /// from the entry.
        /// </summary>
        private AccountStatementDataRow GetRowData(ChargesInformation6 charge,
            ReportEntry2 reportEntry)
        {
            AccountStatementDataRow resultRow = new AccountStatementDataRow();

            if (charge.CdtDbtIndSpecified)
            {
                resultRow.TransactionType = CreditDebitCodeToTransactionType(charge.CdtDbtInd);
            }
            else
            {
                // A charge with no indicator is treated as a debit.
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

            // The charge is assumed to be in one currency, so both currencies match and the rate
            // is 1. Without Amt, all amount and currency fields stay unset.
            if (charge.Amt != null)
            {
                resultRow.Amount = charge.Amt.Value;
                resultRow.AccountCurrencyAmount = resultRow.Amount;
                resultRow.AccountCurrencyId = GetCurrencyId(charge.Amt.Ccy);
                resultRow.TransactionCurrencyId = resultRow.AccountCurrencyId;
                resultRow.ExchangeRate = 1;
            }

            // The charge type is passed so its proprietary id is appended to the entry's bank
            // code.
            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);
            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
            resultRow.IsCharge = true;

            return resultRow;
        }

        /// <summary>
        /// The result is the domain family code and sub-family code concatenated with no separator.
        /// When the charge type holds a GenericIdentification3, its id is added after a space:
        /// family "AB", sub-family "CD" and id "X1" give "ABCD X1". No domain gives null.
        /// </summary>
        private string GetBankTransactionCode(BankTransactionCodeStructure4 bkTxCd,
            ChargeType2Choice tp = null)
        {
            if (bkTxCd.Domn == null)
            {
                return null;
            }

            string resultString = bkTxCd.Domn.Fmly.Cd + bkTxCd.Domn.Fmly.SubFmlyCd;
            if (tp != null && tp.Item != null && tp.Item is GenericIdentification3 gi)
            {
                resultString += " " + gi.Id;
            }

            return resultString;
        }

        /// <summary>
        /// Parts are taken in the order country, town, postcode, street and building number,
        /// skipping empty ones, and joined with ", ". The result goes through
        /// PaymentGeneratorUtils.Truncate with a limit of 250.
        /// </summary>
        private string GetAddress(PostalAddress6 pstlAdr)
        {
            List<string> resultElements = new List<string>();
            if (!string.IsNullOrEmpty(pstlAdr.Ctry))
            {
                resultElements.Add(pstlAdr.Ctry);
            }

            if (!string.IsNullOrEmpty(pstlAdr.TwnNm))
            {
                resultElements.Add(pstlAdr.TwnNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.PstCd))
            {
                resultElements.Add(pstlAdr.PstCd);
            }

            if (!string.IsNullOrEmpty(pstlAdr.StrtNm))
            {
                resultElements.Add(pstlAdr.StrtNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.BldgNb))
            {
                resultElements.Add(pstlAdr.BldgNb);
            }

            return PaymentGeneratorUtils.Truncate(string.Join(", ", resultElements), 250);
        }

        /// <summary>
        /// Only CRDT maps to Credit; every other value maps to Debit.
        /// </summary>
        private BankTransactionType CreditDebitCodeToTransactionType(CreditDebitCode code)
        {
            return code == CreditDebitCode.CRDT
                ? BankTransactionType.Credit
                : BankTransactionType.Debit;
        }

        /// <summary>
        /// String codes "QRR" and "ISR Reference" are matched case-insensitively. A non-string item
        /// is cast to DocumentType3Code, and only SCOR is recognised. Anything else, or a missing
        /// type, gives Unknown.
        /// </summary>
        private CreditorReferenceType GetCreditorReferenceCode(CreditorReferenceInformation2 cri)
        {
            if (cri.Tp != null && cri.Tp.CdOrPrtry != null && cri.Tp.CdOrPrtry.Item != null)
            {
                if (cri.Tp.CdOrPrtry.Item.GetType() == typeof(string))
                {
                    string creditorReferenceType = cri.Tp.CdOrPrtry.Item as string;
                    if ("QRR".Equals(creditorReferenceType, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return CreditorReferenceType.Qr;
                    }

                    if ("ISR Reference".Equals(creditorReferenceType, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return CreditorReferenceType.Isr;
                    }
                }
                else if ((DocumentType3Code) cri.Tp.CdOrPrtry.Item == DocumentType3Code.SCOR)
                {
                    return CreditorReferenceType.Scor;
                }
            }

            return CreditorReferenceType.Unknown;
        }

        /// <summary>
        /// Additional remittance lines are joined with single spaces; a null or empty array gives
        /// null.
        /// </summary>
        private string GetAdditionalCreditorReferenceCode(StructuredRemittanceInformation7 sri)
        {
            return sri.AddtlRmtInf != null && sri.AddtlRmtInf.Length != 0
                ? string.Join(" ", sri.AddtlRmtInf)
                : null;
        }
    }
}
