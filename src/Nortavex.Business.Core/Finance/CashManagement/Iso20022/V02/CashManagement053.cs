/*
 * Turns a parsed camt.053 bank-to-customer statement into a header record and a flat list of rows
 * and batches. ParseStatementHeader reads the group header and the first statement's balances and
 * totals, while ParseStatementRows walks every statement's booked entries and hands each piece to
 * GetRowData or GetBatchData. Those builders share the amount, currency and exchange-rate helpers
 * and the code-mapping helpers further down. Both parse methods read the inherited document field,
 * so that field must hold a deserialized document before either is called.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nortavex.Business.Finance.CashManagement.Iso20022.V02.Camt053;
using Nortavex.Business.Finance.Messages.Utils;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V02
{
    /// <summary>
    /// Statement parser for the camt.053.001.02 message, built on the generic base with the
    /// camt.053 Document as its root type.
    /// </summary>
    public class CashManagement053 : AccountStatementParserBase<Document>
    {
        public CashManagement053(IDataProvider dataProvider)
            : base(dataProvider)
        {
        }

        /// <summary>
        /// The namespace, root element name and namespace postfix returned by these overrides all
        /// belong to camt.053 version 001.02.
        /// </summary>
        protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02";

        protected override string GetSuitableRootElementName()
        {
            return "BkToCstmrStmt";
        }

        protected override string GetSuitableNamespacePostfix()
        {
            return "001.02";
        }

        /// <summary>
        /// Only Stmt[0] feeds the header, so account, balances and totals of any further statements
        /// in the same message are not reflected here.
        /// </summary>
        public override AccountStatementData ParseStatementHeader()
        {
            var result = new AccountStatementData
            {
                Id = document.BkToCstmrStmt.GrpHdr.MsgId,
                Date = document.BkToCstmrStmt.GrpHdr.CreDtTm,
                Type = PaymentStatementType.Camt053
            };

            // The account Id is a choice element, and the IBAN is taken only when the chosen item
            // is a string; otherwise AccountIban is left unset.
            if (document.BkToCstmrStmt.Stmt[0].Acct.Id.Item is string)
            {
                result.AccountIban = (string)document.BkToCstmrStmt.Stmt[0].Acct.Id.Item;
            }

            // Both balances start as null so the fallback total below can tell whether the
            // statement carried an opening and a closing booked balance.
            result.OpeningBalance = null;
            result.ClosingBalance = null;

            // A debit balance is stored as negative. If several balances share a type, the last
            // one wins.
            foreach (var bal in document.BkToCstmrStmt.Stmt[0].Bal)
            {
                if ((BalanceType12Code)bal.Tp.CdOrPrtry.Item == BalanceType12Code.OPBD)
                {
                    result.OpeningBalance = bal.CdtDbtInd == CreditDebitCode.DBIT ? -bal.Amt.Value : bal.Amt.Value;
                }

                if ((BalanceType12Code)bal.Tp.CdOrPrtry.Item == BalanceType12Code.CLBD)
                {
                    result.ClosingBalance = bal.CdtDbtInd == CreditDebitCode.DBIT ? -bal.Amt.Value : bal.Amt.Value;
                }
            }

            // The null-conditional chain yields null when the transaction summary, its totals or
            // the net amount are missing, which selects the derived total below.
            var totalAmount = document.BkToCstmrStmt.Stmt[0].TxsSummry?.TtlNtries?.TtlNetNtryAmt;
            if (totalAmount != null)
            {
                result.TotalAmount = totalAmount;
                result.TotalAmountType = CreditDebitCodeToTransactionType(document.BkToCstmrStmt.Stmt[0].TxsSummry.TtlNtries.CdtDbtInd);
            }
            else
            {
                // The total is derived from the balance difference, with its sign giving the
                // direction. For example, opening 1000 credit and closing 750 credit give 750 -
                // 1000 = -250, so TotalAmount is 250 and the type is Debit. Opening 200 debit
                // (-200) and closing 300 credit give 500 Credit.
                if (result.OpeningBalance != null && result.ClosingBalance != null)
                {
                    result.TotalAmount = System.Math.Abs(result.ClosingBalance.Value - result.OpeningBalance.Value);
                    result.TotalAmountType = result.ClosingBalance.Value - result.OpeningBalance.Value < 0 ?
                        BankTransactionType.Debit : BankTransactionType.Credit;
                }
            }

            return result;
        }

        /// <summary>
        /// Produces rows and batches in document order. A single nodeIndex counter numbers batches,
        /// transaction rows and charge rows together, so NodeOrder gives one global order across
        /// both lists.
        /// </summary>
        public override AccountStatementRowsData ParseStatementRows()
        {
            int nodeIndex = 1;
            var rows = new List<AccountStatementDataRow>();
            var batches = new List<AccountStatementDataBatch>();

            foreach (var stmt in document.BkToCstmrStmt.Stmt)
            {
                // A statement without entries is treated as an empty array, and any entry whose
                // status is not BOOK is skipped entirely.
                foreach (var entry in stmt.Ntry ?? new ReportEntry2[] { })
                {
                    if (entry.Sts == EntryStatus2Code.BOOK)
                    {
                        if (entry.NtryDtls != null)
                        {
                            foreach (var details in entry.NtryDtls)
                            {
                                // Rows go to the top-level list by default. currentRows is
                                // switched to the batch's own list only when a batch is created.
                                AccountStatementDataBatch batch = null;
                                var currentRows = rows;

                                // A batch node is created only for details that carry batch data
                                // or an additional-info indicator and have no transaction details.
                                // Details with transaction details produce plain rows even when
                                // Btch is present.
                                if (details.Btch != null || entry.AddtlInfInd != null)
                                {
                                    if (details.TxDtls == null)
                                    {
                                        batch = GetBatchData(details.Btch, entry);
                                        batch.NodeOrder = nodeIndex;
                                        nodeIndex++;
                                        batches.Add(batch);
                                        currentRows = batch.Rows;
                                    }
                                }

                                if (details.TxDtls != null)
                                {
                                    // Each transaction row is followed immediately by its charge
                                    // rows, and each takes the next number. For example, a
                                    // batch-only entry gets 1, then a transaction with two charges
                                    // gets 2, 3 and 4.
                                    foreach (var tr in details.TxDtls)
                                    {
                                        var currentRow = GetRowData(tr, entry);
                                        currentRow.NodeOrder = nodeIndex;
                                        nodeIndex++;
                                        currentRows.Add(currentRow);

                                        if (tr.Chrgs != null)
                                        {
                                            foreach (var charge in tr.Chrgs)
                                            {
                                                currentRow = GetRowData(charge, entry);
                                                currentRow.NodeOrder = nodeIndex;
                                                nodeIndex++;
                                                currentRows.Add(currentRow);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // An entry without details yields a batch, built from entry data
                            // alone, only when it has an additional-info indicator. Otherwise it
                            // yields nothing.
                            if (entry.AddtlInfInd != null)
                            {
                                var batch = GetBatchData(null, entry);
                                batch.NodeOrder = nodeIndex;
                                nodeIndex++;
                                batches.Add(batch);
                            }
                        }
                    }
                }
            }

            return new AccountStatementRowsData { Rows = rows, Batches = batches };
        }

        /// <summary>
        /// Builds a row for one transaction. Direction, dates, bank code and additional info come
        /// from the enclosing entry, while the reference, amounts, remittance data and parties come
        /// from the transaction.
        /// </summary>
        private AccountStatementDataRow GetRowData(
            EntryTransaction2 transaction, ReportEntry2 reportEntry)
        {
            var result = new AccountStatementDataRow();
            result.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);

            if (transaction.Refs != null)
            {
                result.UniqId = transaction.Refs.EndToEndId;
            }

            if (reportEntry.BookgDt != null)
            {
                result.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                result.ValueDate = reportEntry.ValDt.Item;
            }

            // This call throws when no transaction amount can be found, or when the currencies
            // differ and no rate can be found. In those cases the whole parse fails rather than
            // skipping the row.
            LoadTransactionAmountAndCurrencyData(transaction, reportEntry, result);

            if (transaction.RmtInf != null)
            {
                // Only the first structured remittance block is read, and only when it has
                // creditor reference information.
                if (transaction.RmtInf.Strd != null && transaction.RmtInf.Strd[0] != null &&
                    transaction.RmtInf.Strd[0].CdtrRefInf != null)
                {
                    result.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
                    result.CreditorReferenceInformationType = GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
                    result.AdditionalCreditorReferenceInformation = GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
                }

                if (transaction.RmtInf.Ustrd != null)
                {
                    var sb = new StringBuilder();

                    // Unstructured remittance lines are concatenated with no separator between
                    // them.
                    for (var i = 0; i < transaction.RmtInf.Ustrd.Length; i++)
                    {
                        sb.Append(transaction.RmtInf.Ustrd[i]);

                    }
                    result.UnstructuredCreditorReferenceInformation = sb.ToString();
                }
            }

            result.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

            if (transaction.RltdPties != null)
            {
                if (transaction.RltdPties.Dbtr != null)
                {
                    result.DebtorName = transaction.RltdPties.Dbtr.Nm;
                    if (transaction.RltdPties.Dbtr.PstlAdr != null)
                    {
                        result.DebtorAddress = GetAddress(transaction.RltdPties.Dbtr.PstlAdr);
                    }
                }

                if (transaction.RltdPties.Cdtr != null)
                {
                    result.CreditorName = transaction.RltdPties.Cdtr.Nm;
                    if (transaction.RltdPties.Cdtr.PstlAdr != null)
                    {
                        result.CreditorAddress = GetAddress(transaction.RltdPties.Cdtr.PstlAdr);
                    }
                }
            }

            result.AdditionalInfo = reportEntry.AddtlNtryInf;

            // The reversal flag is honoured only when the XML actually specified it. Otherwise the
            // row is marked as not reversed.
            result.IsReversal = reportEntry.RvslIndSpecified ? reportEntry.RvslInd : false;

            return result;
        }

        /// <summary>
        /// The account currency is the entry amount's currency and is the target for conversion.
        /// The transaction currency is the source, so ExchangeRate converts transaction amounts
        /// into account amounts.
        /// </summary>
        private void LoadTransactionAmountAndCurrencyData(
            EntryTransaction2 transaction,
            ReportEntry2 reportEntry,
            AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            // AccountCurrencyAmount is the transaction's counter-value amount, or null when it is
            // absent.
            resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;

            var transactionAmountDetails = LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
            if (transactionAmountDetails != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmountDetails.Amt.Ccy);
                resultRow.Amount = transactionAmountDetails.Amt.Value;
            }
            else
            {
                throw new LocalizableException(
                    "FinancialStatementParseNoTransactionAmount",
                    "Financial statement can not be imported, because transaction amount can not be definately determined");
            }

            // With equal currencies the rate is 1, and the counter value, when present, replaces
            // the amount chosen from instructed or transaction amounts.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                if (resultRow.AccountCurrencyAmount != null)
                {
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
                }
            }
            else
            {
                var exchangeRate = LoadExchangeRate(transaction, reportEntry,
                    transactionAmountDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);

                if (exchangeRate != null)
                {
                    resultRow.ExchangeRate = exchangeRate.Value;
                }
                else
                {
                    throw new LocalizableException(
                        "FinancialStatementParseNoExchangeRate",
                        "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
                }
            }
        }

        /// <summary>
        /// Batch version of the amount logic, read from entry-level amounts only. Unlike the
        /// transaction version it never throws for a missing amount and falls back to the entry
        /// amount itself.
        /// </summary>
        private void LoadBatchAmountAndCurrencyData(
            ReportEntry2 reportEntry,
            AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;

            var transactionAmountDetails = LoadEntryAmountAndCurrency(reportEntry);
            if (transactionAmountDetails != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmountDetails.Amt.Ccy);
                resultRow.Amount = transactionAmountDetails.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
                resultRow.Amount = reportEntry.Amt.Value;
            }

            // The early return leaves AccountCurrencyAmount as the counter value or null, since no
            // conversion is needed.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1m;
                return;
            }

            var exchangeRate = LoadExchangeRate(null, reportEntry,
                transactionAmountDetails, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);

            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
            }
            else
            {
                throw new LocalizableException(
                    "FinancialStatementParseNoExchangeRate",
                    "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
            }
        }

        /// <summary>
        /// A debit prefers the instructed amount and then the transaction amount. Any other code
        /// reverses that order. The first non-null value is returned, or null if both are missing.
        /// </summary>
        private AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(CreditDebitCode creditDebitCode, EntryTransaction2 transaction)
        {
            var amountDetails = creditDebitCode == CreditDebitCode.DBIT
                ? new[] { transaction?.AmtDtls?.InstdAmt, transaction?.AmtDtls?.TxAmt }
                : new[] { transaction?.AmtDtls?.TxAmt, transaction?.AmtDtls?.InstdAmt };

            return amountDetails.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// Only the entry's instructed amount is considered here, so null means the caller falls
        /// back to the entry amount.
        /// </summary>
        private AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(ReportEntry2 reportEntry)
        {
            var amountDetails = new[] { reportEntry?.AmtDtls?.InstdAmt };
            return amountDetails.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// First looks for an explicit currency-exchange block whose source and target currencies
        /// match, checking candidates in array order. The chosen amount comes first, then the
        /// transaction amounts, then the entry amounts.
        /// </summary>
        private decimal? LoadExchangeRate(
            EntryTransaction2 transaction,
            ReportEntry2 reportEntry,
            AmountAndCurrencyExchangeDetails3 transactionAmountDetails,
            long targetCurrencyId,
            long sourceCurrencyId)
        {
            var exchangeRateCandidates = new[]
            {
                transactionAmountDetails,
                transaction?.AmtDtls?.CntrValAmt,
                transaction?.AmtDtls?.InstdAmt,
                transaction?.AmtDtls?.TxAmt,
                reportEntry.AmtDtls?.CntrValAmt,
                reportEntry.AmtDtls?.InstdAmt,
                reportEntry.AmtDtls?.TxAmt
            };

            // Null candidates are filtered out before the match test. The rate of the first
            // matching candidate is returned as given, with no check against the amounts.
            var exchangeRateCandidate = exchangeRateCandidates
                .Where(x => x != null)
                .FirstOrDefault(x => ContainsExchangeRate(x, targetCurrencyId, sourceCurrencyId));

            if (exchangeRateCandidate != null)
            {
                return exchangeRateCandidate?.CcyXchg?.XchgRate;
            }

            // Derivation from amounts uses transaction-level amounts; a batch passing a null
            // transaction sets its own instructed amount against the entry amount.
            var amountDetailsCandidates = new[]
            {
                transactionAmountDetails?.Amt,
                transaction?.AmtDtls?.CntrValAmt?.Amt,
                transaction?.AmtDtls?.InstdAmt?.Amt,
                transaction?.AmtDtls?.TxAmt?.Amt,
                transaction == null ? reportEntry.Amt : null
            };

            var amountCandidates = amountDetailsCandidates.Where(x => x != null);
            return CalculateExchangeRateFromAmounts(amountCandidates, targetCurrencyId, sourceCurrencyId);
        }

        /// <summary>
        /// True only when the exchange block names a source currency. The target currency falls
        /// back to the amount's own currency when TrgtCcy is missing, and both ids must match the
        /// requested pair.
        /// </summary>
        private bool ContainsExchangeRate(AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId,
            long sourceCurrencyId)
        {
            if (amountDetails == null || amountDetails.CcyXchg?.SrcCcy == null)
            {
                return false;
            }

            var targetCurrency = amountDetails.CcyXchg.TrgtCcy ?? amountDetails.Amt.Ccy;
            if (targetCurrency == null)
            {
                return false;
            }

            return GetCurrencyId(targetCurrency) == targetCurrencyId &&
                   GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId;
        }

        /// <summary>
        /// Divides the first amount in the target currency by the first amount in the source
        /// currency. For example, 92 in the account currency and 100 in the transaction currency
        /// give 92 / 100 = 0.92.
        /// </summary>
        private decimal? CalculateExchangeRateFromAmounts(
            IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails,
            long targetCurrencyId,
            long sourceCurrencyId)
        {
            var targetAmount = amountDetails
                .FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;

            var sourceAmount = amountDetails
                .FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;

            // Returns null when either currency has no amount, or when the source amount is zero,
            // which would make the division throw.
            if (targetAmount == null || sourceAmount == null || sourceAmount == 0)
            {
                return null;
            }

            return targetAmount / sourceAmount;
        }

        /// <summary>
        /// Builds a batch node. When batch information is null, as for entries without details,
        /// every field comes from the entry.
        /// </summary>
        private AccountStatementDataBatch GetBatchData(BatchInformation2 batch, ReportEntry2 reportEntry)
        {
            var result = new AccountStatementDataBatch();
            // The batch's own credit/debit indicator is used only when it was specified in the
            // XML. Otherwise the entry's indicator decides the direction.
            if (batch != null && batch.CdtDbtIndSpecified)
            {
                result.TransactionType = CreditDebitCodeToTransactionType(batch.CdtDbtInd);
            }
            else
            {
                result.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
            }

            if (batch != null)
            {
                // The payment-information id is preferred over the message id. With neither
                // present, UniqId stays unset.
                if (batch.PmtInfId != null)
                {
                    result.UniqId = batch.PmtInfId;
                }
                else if (batch.MsgId != null)
                {
                    result.UniqId = batch.MsgId;
                }

                // NumberOfTransactions is set only when NbOfTxs parses as an int. A non-numeric or
                // overflowing value leaves it unset.
                if (batch.NbOfTxs != null && int.TryParse(batch.NbOfTxs, out int nbOfTxs))
                {
                    result.NumberOfTransactions = nbOfTxs;
                }
            }

            if (reportEntry.BookgDt != null)
            {
                result.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                result.ValueDate = reportEntry.ValDt.Item;
            }

            LoadBatchAmountAndCurrencyData(reportEntry, result);

            result.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

            result.AdditionalInfo = reportEntry.AddtlNtryInf;

            if (reportEntry.AddtlInfInd != null && reportEntry.AddtlInfInd.MsgId != null)
            {
                result.MessageId = reportEntry.AddtlInfInd.MsgId;
            }

            return result;
        }

        /// <summary>
        /// Builds a row for one charge. It is marked IsCharge and numbered right after its
        /// transaction row by ParseStatementRows.
        /// </summary>
        private AccountStatementDataRow GetRowData(
            ChargesInformation6 charge, ReportEntry2 reportEntry)
        {
            var result = new AccountStatementDataRow();

            if (charge.CdtDbtIndSpecified)
            {
                result.TransactionType = CreditDebitCodeToTransactionType(charge.CdtDbtInd);
            }
            else
            {
                // A charge whose indicator is not specified is treated as a debit.
                result.TransactionType = BankTransactionType.Debit;
            }

            if (reportEntry.BookgDt != null)
            {
                result.BookingDate = reportEntry.BookgDt.Item;
            }

            if (reportEntry.ValDt != null)
            {
                result.ValueDate = reportEntry.ValDt.Item;
            }

            // Charges are taken as already in account currency. Both currency ids are the charge
            // currency and the rate is 1, with no conversion against the entry currency. If Amt is
            // null, the amount fields keep their defaults.
            if (charge.Amt != null)
            {
                result.Amount = charge.Amt.Value;
                result.AccountCurrencyAmount = result.Amount;
                result.AccountCurrencyId = GetCurrencyId(charge.Amt.Ccy);
                result.TransactionCurrencyId = result.AccountCurrencyId;
                result.ExchangeRate = 1m;
            }

            result.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);

            result.AdditionalInfo = reportEntry.AddtlNtryInf;

            result.IsCharge = true;

            return result;
        }

        /// <summary>
        /// Returns null when the domain part is absent. Otherwise it joins the family code and
        /// sub-family code with no separator and, for a charge with a proprietary type, appends a
        /// space and that type's Id.
        /// </summary>
        private string GetBankTransactionCode(
            BankTransactionCodeStructure4 bkTxCd, ChargeType2Choice tp = null)
        {
            if (bkTxCd.Domn == null)
                return null;

            string result = bkTxCd.Domn.Fmly.Cd + bkTxCd.Domn.Fmly.SubFmlyCd;
            if (tp != null && tp.Item != null)
            {
                if (tp.Item is GenericIdentification3)
                {
                    result += " " + ((GenericIdentification3)tp.Item).Id;
                }
            }
            return result;
        }

        /// <summary>
        /// Non-empty parts are joined with ", " in the order country, town, post code, street,
        /// building number, and the result is passed to PaymentGeneratorUtils.Truncate with a limit
        /// of 250.
        /// </summary>
        private string GetAddress(PostalAddress6 pstlAdr)
        {
            var result = new List<string>();
            if (!string.IsNullOrEmpty(pstlAdr.Ctry))
            {
                result.Add(pstlAdr.Ctry);
            }

            if (!string.IsNullOrEmpty(pstlAdr.TwnNm))
            {
                result.Add(pstlAdr.TwnNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.PstCd))
            {
                result.Add(pstlAdr.PstCd);
            }

            if (!string.IsNullOrEmpty(pstlAdr.StrtNm))
            {
                result.Add(pstlAdr.StrtNm);
            }

            if (!string.IsNullOrEmpty(pstlAdr.BldgNb))
            {
                result.Add(pstlAdr.BldgNb);
            }

            return PaymentGeneratorUtils.Truncate(string.Join(", ", result), 250);
        }

        /// <summary>
        /// Only CRDT maps to Credit. Every other code maps to Debit.
        /// </summary>
        private BankTransactionType CreditDebitCodeToTransactionType(CreditDebitCode code)
        {
            if (code == CreditDebitCode.CRDT)
                return BankTransactionType.Credit;

            return BankTransactionType.Debit;
        }

        /// <summary>
        /// A string (proprietary) type is compared case-insensitively with "QRR" and "ISR
        /// Reference". Any other value of the choice is cast to DocumentType3Code and checked for
        /// SCOR. Unrecognised strings, other codes and missing types all give Unknown.
        /// </summary>
        private CreditorReferenceType GetCreditorReferenceCode(CreditorReferenceInformation2 cri)
        {
            if (cri.Tp != null && cri.Tp.CdOrPrtry != null && cri.Tp.CdOrPrtry.Item != null)
            {
                if (cri.Tp.CdOrPrtry.Item.GetType() == typeof(string))
                {
                    var customValue = cri.Tp.CdOrPrtry.Item as string;
                    if ("QRR".Equals(customValue, System.StringComparison.InvariantCultureIgnoreCase))
                    {
                        return CreditorReferenceType.Qr;
                    }

                    if ("ISR Reference".Equals(customValue, System.StringComparison.InvariantCultureIgnoreCase))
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
        /// Returns null for a missing or empty array. Otherwise the additional remittance lines are
        /// joined with single spaces.
        /// </summary>
        private string GetAdditionalCreditorReferenceCode(StructuredRemittanceInformation7 sri)
        {
            if (sri.AddtlRmtInf == null || sri.AddtlRmtInf.Length == 0)
                return null;

            return string.Join(" ", sri.AddtlRmtInf);
        }
    }
}
