/*
 * Turns a camt.053 version 04 bank-to-customer statement, held in the `document` field, into a
 * statement header plus lists of rows and batches. ParseStatementHeader reads the group header and
 * only the first statement's account, balances and totals. ParseStatementRows walks the booked
 * entries of every statement. Each transaction becomes a row, each of its charge records becomes a
 * further row, and entries without transaction details become batches. Rows and batches share the
 * same amount and currency logic: the account currency comes from the entry amount and the
 * transaction currency from the amount details, and a missing exchange rate is read from exchange
 * data or derived from two amounts. If neither works, an exception stops the import.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using Nortavex.Business.Finance.CashManagement.Iso20022.V04.Camt053;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V04
{
    /// <summary>
    /// The three overrides below supply the fixed namespace, root element name and namespace
    /// postfix for this message version; the parsing methods assume `document` is already filled
    /// in.
    /// </summary>
    public class CashManagement053 : AccountStatementParserBase<Document>
    {
        public CashManagement053(IDataProvider dataProvider)
            : base(dataProvider)
        {
        }

        protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.053.001.04";

        protected override string GetSuitableRootElementName()
        {
            return "BkToCstmrStmt";
        }

        protected override string GetSuitableNamespacePostfix()
        {
            return "001.04";
        }

        /// <summary>
        /// Only Stmt[0] is read for the IBAN, balances and totals, so Stmt must have at least one
        /// element, and any later statements do not affect the header.
        /// </summary>
        public override AccountStatementData ParseStatementHeader()
        {
            var result = new AccountStatementData
            {
                Id = document.BkToCstmrStmt.GrpHdr.MsgId,
                Date = (DateTime)document.BkToCstmrStmt.GrpHdr.CreDtTm,
                Type = PaymentStatementType.Camt053
            };

            // The account id is a choice element; only the string alternative is taken as the
            // IBAN, and any other alternative leaves AccountIban unset.
            if (document.BkToCstmrStmt.Stmt[0].Acct.Id.Item is string)
            {
                result.AccountIban = (string)document.BkToCstmrStmt.Stmt[0].Acct.Id.Item;
            }

            // Both balances start as null, so a statement that lacks an OPBD or CLBD balance keeps
            // null there, and the fallback total below can detect that.
            result.OpeningBalance = null;
            result.ClosingBalance = null;

            foreach (CashBalance3 balance in document.BkToCstmrStmt.Stmt[0].Bal)
            {
                // The cast assumes the balance type is given as a code, not as a proprietary
                // string. Codes other than CLBD and OPBD are ignored, and a repeated type
                // overwrites the earlier value.
                BalanceType12Code t = (BalanceType12Code)balance.Tp.CdOrPrtry.Item;
                switch (t)
                {
                    case BalanceType12Code.CLBD:
                        // Balances are stored signed: an amount of 150.00 marked DBIT becomes
                        // -150.00, and CRDT keeps it positive.
                        result.ClosingBalance = balance.CdtDbtInd == CreditDebitCode.DBIT ? -balance.Amt.Value : balance.Amt.Value;
                        break;
                    case BalanceType12Code.OPBD:
                        result.OpeningBalance = balance.CdtDbtInd == CreditDebitCode.DBIT ? -balance.Amt.Value : balance.Amt.Value;
                        break;
                }
            }

            // The null-conditional chain yields null when the summary, the entry totals or the net
            // entry is absent, and that null selects the fallback below.
            decimal? totalSum = document.BkToCstmrStmt.Stmt[0].TxsSummry?.TtlNtries?.TtlNetNtry?.Amt;

            if (totalSum != null)
            {
                result.TotalAmount = totalSum;
                // When the bank supplies a net total, its amount is taken unchanged and its
                // credit/debit flag gives the direction.
                result.TotalAmountType = CreditDebitCodeToTransactionType(document.BkToCstmrStmt.Stmt[0].TxsSummry.TtlNtries.TtlNetNtry.CdtDbtInd);
            }
            else if(result.OpeningBalance != null && result.ClosingBalance != null)
            {
                // The fallback uses the balance difference as an unsigned total with a separate
                // direction. For example, opening 1000 and closing 750 give a difference of -250,
                // so TotalAmount is 250 and the type is Debit; equal balances give 0 and Credit.
                result.TotalAmount = Math.Abs(result.ClosingBalance.Value - result.OpeningBalance.Value);
                result.TotalAmountType = (result.ClosingBalance.Value - result.OpeningBalance.Value) < 0 ? BankTransactionType.Debit : BankTransactionType.Credit;
            }

            return result;
        }
        /// <summary>
        /// Returns top-level rows and batches separately. Each produced item gets the next
        /// NodeOrder value from one shared counter, so ordering across both lists follows document
        /// order.
        /// </summary>
        public override AccountStatementRowsData ParseStatementRows()
        {
            // The counter starts at 1 and is incremented after every row, charge row and batch,
            // across all statements.
            int nodeOrder = 1;
            var resultRows = new List<AccountStatementDataRow>();
            var resultBatches = new List<AccountStatementDataBatch>();

            foreach (AccountStatement4 accountStatement in document.BkToCstmrStmt.Stmt)
            {
                // A statement without entries (Ntry null) is treated as empty instead of failing
                // the loop.
                foreach (ReportEntry4 reportEntry in accountStatement.Ntry ?? Enumerable.Empty<ReportEntry4>())
                {
                    // Only booked entries are imported; entries with any other status are skipped
                    // entirely.
                    if (reportEntry.Sts == EntryStatus1Choice.BOOK)
                    {
                        if (reportEntry.NtryDtls != null)
                        {
                            for (int j = 0; j < reportEntry.NtryDtls.Length; j++)
                            {
                                EntryDetails3 entryDetails = reportEntry.NtryDtls[j];
                                AccountStatementDataBatch batchData = null;
                                var rowList = resultRows;
                                // rowList defaults to the top-level rows. A batch is created only
                                // when the details carry batch data or the entry has an
                                // additional-info indicator, and only if there are no transaction
                                // details; when transactions are present they become ordinary rows
                                // even if Btch is set.
                                if (entryDetails.Btch != null || reportEntry.AddtlInfInd != null)
                                {
                                    // batch
                                    if (entryDetails.TxDtls == null)
                                    {
                                        batchData = GetBatchData(entryDetails.Btch, reportEntry);
                                        batchData.NodeOrder = nodeOrder;
                                        nodeOrder++;
                                        resultBatches.Add(batchData);

                                        rowList = batchData.Rows;
                                    }
                                }

                                if (entryDetails.TxDtls != null)
                                {
                                    // Each transaction row is followed at once by its charge rows.
                                    // A transaction numbered 5 with two charge records therefore
                                    // yields NodeOrder 5, 6 and 7.
                                    for (int k = 0; k < entryDetails.TxDtls.Length; k++)
                                    {
                                        EntryTransaction4 transaction = entryDetails.TxDtls[k];
                                        AccountStatementDataRow rowData = GetRowData(transaction, reportEntry);
                                        rowData.NodeOrder = nodeOrder;
                                        nodeOrder++;
                                        rowList.Add(rowData);

                                        if (transaction.Chrgs != null && transaction.Chrgs.Rcrd != null)
                                        {
                                            // each charge as separate row
                                            foreach (ChargesRecord2 charge in transaction.Chrgs.Rcrd)
                                            {
                                                rowData = GetRowData(charge, reportEntry);
                                                rowData.NodeOrder = nodeOrder;
                                                nodeOrder++;
                                                rowList.Add(rowData);
                                            }
                                        }

                                    }
                                }
                            }

                        } else if(reportEntry.AddtlInfInd != null)
                        {
                            AccountStatementDataBatch batchData = GetBatchData(null, reportEntry);
                            batchData.NodeOrder = nodeOrder;
                            nodeOrder++;
                            resultBatches.Add(batchData);
                        }
                    }
                }
            }

            return new AccountStatementRowsData
            {
                Rows = resultRows,
                Batches = resultBatches
            };
        }

        /// <summary>
        /// Builds a row by combining transaction-level data (reference, remittance, parties,
        /// amounts) with entry-level data (direction, dates, bank transaction code, additional info
        /// and reversal flag).
        /// </summary>
        private AccountStatementDataRow GetRowData(EntryTransaction4 transaction, ReportEntry4 reportEntry)
        {
            var resultRow = new AccountStatementDataRow();

            // The direction comes from the entry's indicator, so every transaction under one entry
            // gets the same type.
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

            // Sets the currencies, the amount and the exchange rate. It throws when the currencies
            // differ and no rate can be found, which aborts the whole ParseStatementRows call.
            LoadTransactionAmountAndCurrencyData(transaction, reportEntry, resultRow);

            if (transaction.RmtInf != null)
            {
                // Only the first structured remittance element is read, and only when it carries
                // creditor reference information.
                if (transaction.RmtInf.Strd != null && transaction.RmtInf.Strd[0] != null && transaction.RmtInf.Strd[0].CdtrRefInf != null)
                {
                    resultRow.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
                    resultRow.CreditorReferenceInformationType = GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
                    resultRow.AdditionalCreditorReferenceInformation = GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
                }

                if (transaction.RmtInf.Ustrd != null)
                {
                    // Unstructured lines are concatenated with no separator, so ["AB", "CD"]
                    // becomes "ABCD".
                    var result = new StringBuilder();

                    for (int i = 0; i < transaction.RmtInf.Ustrd.Length; i++)
                    {
                        result.Append(transaction.RmtInf.Ustrd[i]);
                    }

                    resultRow.UnstructuredCreditorReferenceInformation = result.ToString();
                }
            }

            // GetBankTransactionCode dereferences the code structure directly, so every entry is
            // expected to carry BkTxCd.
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
            // RvslInd counts only when its Specified flag is set; otherwise the row is not a
            // reversal.
            resultRow.IsReversal = reportEntry.RvslIndSpecified ? reportEntry.RvslInd : false;

            return resultRow;
        }

        /// <summary>
        /// The account currency and its counter-value amount come from the entry and the
        /// transaction's CntrValAmt. The transaction currency and amount come from the preferred
        /// amount details, or from transaction.Amt when those are missing.
        /// </summary>
        private void LoadTransactionAmountAndCurrencyData(EntryTransaction4 transaction, ReportEntry4 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;

            decimal resultAmount;

            // Returns InstdAmt or TxAmt depending on the entry direction, or null when neither is
            // present.
            AmountAndCurrencyExchangeDetails3 transactionAmountDetails = LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
            if (transactionAmountDetails != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmountDetails.Amt.Ccy);
                resultAmount = transactionAmountDetails.Amt.Value;
            } else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transaction.Amt.Ccy);
                resultAmount = transaction.Amt.Value;
            }

            resultRow.Amount = resultAmount;

            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                // The account currency and the transaction currency are the same.
                // The decimal places somehow can variate in several sources, inconsistency up to hundreths can be suspected. Use the account currency.

                resultRow.ExchangeRate = 1;
                // The counter-value amount replaces Amount only when it exists; otherwise the
                // amount from the details or from transaction.Amt stays.
                if (resultRow.AccountCurrencyAmount != null)
                {
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
                }
            } else
            {
                // The account currency is passed as the target and the transaction currency as the
                // source, so the rate satisfies account amount = transaction amount × rate.
                var exchangeRate = LoadExchangeRate(transaction, reportEntry, transactionAmountDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);

                if (exchangeRate != null)
                {
                    resultRow.ExchangeRate = exchangeRate.Value;
                }
                else
                {
                    // No amount and no rate data in the account currency - the transaction data can not be resolved.
                    throw new LocalizableException("FinancialStatementParseNoExchangeRate", "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
                }
            }
        }

        /// <summary>
        /// Same steps as the transaction variant, but taken only from the entry's own amount
        /// details. AccountCurrencyAmount is stored, but it does not replace Amount when the
        /// currencies match.
        /// </summary>
        private void LoadBatchAmountAndCurrencyData(ReportEntry4 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;

            // The batch amount in the transaction currency.
            AmountAndCurrencyExchangeDetails3 entryAmountDetails = LoadEntryAmountAndCurrency(reportEntry);
            if (entryAmountDetails != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(entryAmountDetails.Amt.Ccy);
                resultRow.Amount = entryAmountDetails.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
                resultRow.Amount = reportEntry.Amt.Value;
            }

            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1;
                // resultRow.Amount is already equal to the account amount, so resultRow.AccountCurrencyAmount not used.
            } else
            {
                // With no transaction passed, only the entry-level details and the entry amount
                // itself can supply the rate.
                var exchangeRate = LoadExchangeRate(null, reportEntry, entryAmountDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
                if (exchangeRate != null)
                {
                    resultRow.ExchangeRate = exchangeRate.Value;
                }
                else
                {
                    // No amount and no rate data in the account currency - the transaction data can not be resolved.
                    throw new LocalizableException("FinancialStatementParseNoExchangeRate", "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
                }
            }
        }

        /**
         * Loads transaction amount and currency data from the transaction amount details.
         */
        private AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(CreditDebitCode creditDebitCode, EntryTransaction4 transaction)
        {
            // The debit transaction amounts are searched in another sequence.
            IEnumerable<AmountAndCurrencyExchangeDetails3> possibleAmountDetails = creditDebitCode == CreditDebitCode.DBIT ?
                new AmountAndCurrencyExchangeDetails3[]{
                    transaction?.AmtDtls?.InstdAmt,
                    transaction?.AmtDtls?.TxAmt
                } :
                new AmountAndCurrencyExchangeDetails3[]
                {
                    transaction?.AmtDtls?.TxAmt
                };

            // For DBIT the instructed amount is preferred over the transaction amount; for CRDT
            // only TxAmt is considered. The result is null when no candidate exists.
            return possibleAmountDetails.FirstOrDefault(x => x != null);
        }

        // Find the batch amounts and currencies from the transaction report tag itself, not from the transaction.
        // This works also when there is no transaction in the report, but for all the transactions the amounts are given in the report part (i.e. batch).
        private AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(ReportEntry4 reportEntry)
        {
            // The single-element array makes this return InstdAmt, or null when it or the amount
            // details are missing.
            return new AmountAndCurrencyExchangeDetails3[]{
                reportEntry?.AmtDtls?.InstdAmt
            }.FirstOrDefault(x => x != null);
        }

        /**
         * Find an exchange rate from:
         * - transaction amount details and transaction amount details holder (eg. transaction or entry);
         * - source and target amounts and currencies; or
         * - transaction instructed amount and source and target currency.
         */
        private decimal? LoadExchangeRate(EntryTransaction4 transaction, ReportEntry4 reportEntry, AmountAndCurrencyExchangeDetails3 transactionAmountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            // the details existing in the transaction
            AmountAndCurrencyExchangeDetails3 exchangeSource = new AmountAndCurrencyExchangeDetails3[]{
                transactionAmountDetails,
                transaction?.AmtDtls?.CntrValAmt,
                transaction?.AmtDtls?.InstdAmt,
                transaction?.AmtDtls?.TxAmt,
                reportEntry.AmtDtls?.CntrValAmt,
                reportEntry.AmtDtls?.InstdAmt,
                reportEntry.AmtDtls?.TxAmt
            }
                .Where(x => x != null)
                .FirstOrDefault(x => ContainsExchangeRate(x, targetCurrencyId, sourceCurrencyId));

            // The first candidate, in the listed order, whose exchange data matches both
            // currencies wins, and its rate is returned without conversion. Only when none matches
            // does the code go on to derive a rate from amounts.
            if (exchangeSource != null)
            {
                return exchangeSource?.CcyXchg?.XchgRate;
            }

            // the amount details existing in the transaction
            IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountSource = new ActiveOrHistoricCurrencyAndAmount[]{
                transaction?.Amt,
                transactionAmountDetails?.Amt,
                transaction?.AmtDtls?.CntrValAmt?.Amt,
                transaction?.AmtDtls?.InstdAmt?.Amt,
                transaction?.AmtDtls?.TxAmt?.Amt,
                transaction == null ? reportEntry.Amt : null
            }
            .Where(x => x != null);

            // The entry amount is a candidate only for batches, where transaction is null. For
            // example, an account amount of 90 EUR and a source amount of 100 USD give 0.9; if no
            // pair is found the result is null.
            return CalculateExchangeRateFromAmounts(amountSource, targetCurrencyId, sourceCurrencyId);

        }

        /// <summary>
        /// A candidate qualifies only when its source currency maps to the source id and its target
        /// currency maps to the target id. The target is TrgtCcy, or the amount's own currency when
        /// TrgtCcy is absent.
        /// </summary>
        private bool ContainsExchangeRate(AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            // Must have an exchange rate and source currency. The exchange rate currency is optional itselft, but it should be the same as the target currency id.
            if(amountDetails == null || amountDetails.CcyXchg?.SrcCcy == null)
            {
                return false;
            }

            string exchangeRateCurrencyId = amountDetails.CcyXchg.TrgtCcy ?? amountDetails.Amt.Ccy;
            if(exchangeRateCurrencyId == null)
            {
                return false;
            }

            return GetCurrencyId(exchangeRateCurrencyId) == targetCurrencyId && GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId;
        }

        // a=b*x
        // x=a/b
        private decimal? CalculateExchangeRateFromAmounts(IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            // The first amount in each currency wins, so the candidate order built in
            // LoadExchangeRate decides which figures form the ratio.
            var targetAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;
            var sourceAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;

            // A missing amount in either currency, or a zero source amount, gives null instead of
            // a division error, so the caller throws its localized exception.
            if(targetAmount == null || sourceAmount == null || sourceAmount == 0)
            {
                return null;
            }

            return targetAmount / sourceAmount;
        }

        /// <summary>
        /// Builds a batch from optional Btch data and the entry. Btch fields take precedence for
        /// direction and identity, and the entry supplies the dates, amounts, code and message id.
        /// </summary>
        private AccountStatementDataBatch GetBatchData(BatchInformation2 batch, ReportEntry4 reportEntry)
        {
            var resultBatch = new AccountStatementDataBatch();
                
            if (batch != null && batch.CdtDbtIndSpecified)
            {
                // The batch's own indicator is used only when its Specified flag is set; otherwise
                // the entry direction applies.
                resultBatch.TransactionType = CreditDebitCodeToTransactionType(batch.CdtDbtInd);
            } else
            {
                resultBatch.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
            }

            if (batch != null)
            {
                if(batch.PmtInfId != null)
                {
                    // The payment information id is preferred for UniqId, the message id is the
                    // fallback, and UniqId stays unset when both are missing.
                    resultBatch.UniqId = batch.PmtInfId;
                } else
                {
                    if(batch.MsgId != null)
                    {
                        resultBatch.UniqId = batch.MsgId;
                    }
                }

                if (batch.NbOfTxs != null)
                {
                    int numberOfTransactions;
                    // NbOfTxs is text; "12" sets 12, while a value that does not parse as an int
                    // leaves NumberOfTransactions unset.
                    if (int.TryParse(batch.NbOfTxs, out numberOfTransactions))
                    {
                        resultBatch.NumberOfTransactions = numberOfTransactions;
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

            // The batch's currencies, amount and exchange rate come from the entry, with the same
            // exception as rows when no rate exists.
            LoadBatchAmountAndCurrencyData(reportEntry, resultBatch);

            resultBatch.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);
            resultBatch.AdditionalInfo = reportEntry.AddtlNtryInf;

            if(reportEntry.AddtlInfInd != null && reportEntry.AddtlInfInd.MsgId != null)
            {
                // The message id comes from the entry's additional-info indicator, which is also
                // one of the triggers for creating a batch.
                resultBatch.MessageId = reportEntry.AddtlInfInd.MsgId;
            }

            return resultBatch;
        }

        /// <summary>
        /// Builds a separate row for one charge record; the dates, bank transaction code and
        /// additional info come from the parent entry.
        /// </summary>
        private AccountStatementDataRow GetRowData(ChargesRecord2 charge, ReportEntry4 reportEntry)
        {
            var resultRow = new AccountStatementDataRow();

            if (charge.CdtDbtIndSpecified)
            {
                resultRow.TransactionType = CreditDebitCodeToTransactionType(charge.CdtDbtInd);
            } else
            {
                // A charge without a specified indicator is treated as a debit.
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

            // The charge's currency is used as both account and transaction currency with rate 1,
            // and no entry currency is consulted. Without Amt, the amount and currency fields keep
            // their defaults.
            if (charge.Amt != null)
            {
                resultRow.Amount = charge.Amt.Value;
                resultRow.AccountCurrencyAmount = resultRow.Amount;
                resultRow.AccountCurrencyId = GetCurrencyId(charge.Amt.Ccy);
                resultRow.TransactionCurrencyId = resultRow.AccountCurrencyId;
                resultRow.ExchangeRate = 1;
            }

            // The charge type is passed so that a proprietary charge id can be appended to the
            // code.
            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);
            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
            resultRow.IsCharge = true;

            return resultRow;
        }

        private string GetBankTransactionCode(BankTransactionCodeStructure4 bkTxCd, ChargeType3Choice tp = null)
        {
            if (bkTxCd.Domn == null)
            {
                return null;
            }

            // The code is the family code followed directly by the sub-family code; when Domn is
            // present, Fmly is expected to be present too.
            string resultCode = bkTxCd.Domn.Fmly.Cd + bkTxCd.Domn.Fmly.SubFmlyCd;

            // Only a proprietary identification is appended; a charge type given as a code adds
            // nothing.
            if (tp != null && tp.Item != null && (tp.Item is GenericIdentification3))
            {
                // Sample
                // Cd : 104
                // SubCd: 525
                // Charge Type: QS007
                resultCode += " " + ((GenericIdentification3)tp.Item).Id;
            }

            // With the sample values above the result is "104525 QS007"; with no domain the result
            // is null.
            return resultCode;
        }

        private string GetAddress(PostalAddress6 pstlAdr)
        {
            // Parts are collected in the order country, town, postcode, street, building number,
            // and empty parts are skipped. For example, country "CH", town "Bern" and street
            // "Main" give "CH, Bern, Main", cut to at most 250 characters.
            var result = new List<string>();

            if (!String.IsNullOrEmpty(pstlAdr.Ctry))
            {
                result.Add(pstlAdr.Ctry);
            }
            if (!String.IsNullOrEmpty(pstlAdr.TwnNm))
            {
                result.Add(pstlAdr.TwnNm);
            }
            if (!String.IsNullOrEmpty(pstlAdr.PstCd))
            {
                result.Add(pstlAdr.PstCd);
            }
            if (!String.IsNullOrEmpty(pstlAdr.StrtNm))
            {
                result.Add(pstlAdr.StrtNm);
            }
            if (!String.IsNullOrEmpty(pstlAdr.BldgNb))
            {
                result.Add(pstlAdr.BldgNb);
            }

            return Nortavex.Business.Finance.Messages.Utils.PaymentGeneratorUtils.Truncate(String.Join(", ", result), 250);
        }

        /// <summary>
        /// Any value other than CRDT, including DBIT, maps to Debit.
        /// </summary>
        private BankTransactionType CreditDebitCodeToTransactionType(CreditDebitCode code)
        {
            if (code == CreditDebitCode.CRDT)
            {
                return BankTransactionType.Credit;
            } else
            {
                return BankTransactionType.Debit;
            }
        }

        private CreditorReferenceType GetCreditorReferenceCode(CreditorReferenceInformation2 cri)
        {

            // for some reason there is different format of storing reference type - in some banks ReferenceType is string with value QRR or ISR Reference,
            // in other ReferenceType is enum with value SCOR
            if (cri.Tp != null && cri.Tp.CdOrPrtry != null && cri.Tp.CdOrPrtry.Item != null)
            {
                // String types are matched case-insensitively against the two known texts; any
                // other string falls through to Unknown.
                if (cri.Tp.CdOrPrtry.Item is string)
                {
                    string value = cri.Tp.CdOrPrtry.Item as string;

                    if (value.Equals("QRR", StringComparison.InvariantCultureIgnoreCase))
                    {
                        return CreditorReferenceType.Qr;
                    }
                    else if (value.Equals("ISR Reference", StringComparison.InvariantCultureIgnoreCase))
                    {
                        return CreditorReferenceType.Isr;
                    }
                }
                else if ((DocumentType3Code)cri.Tp.CdOrPrtry.Item == DocumentType3Code.SCOR)
                {
                    return CreditorReferenceType.Scor;
                }
            }

            return CreditorReferenceType.Unknown;
        }

        /// <summary>
        /// Additional remittance lines are joined with single spaces. A null or empty array gives
        /// null, so the row field stays empty.
        /// </summary>
        private string GetAdditionalCreditorReferenceCode(StructuredRemittanceInformation9 sri)
        {
            if (sri.AddtlRmtInf != null && sri.AddtlRmtInf.Length > 0)
            {
                return String.Join(" ", sri.AddtlRmtInf);
            }

            return null;
        }
    }
}
