/*
 * Turns an ISO 20022 camt.053.001.08 bank-to-customer statement, held by the base class in the
 * `document` field, into a statement header plus a list of rows and batches. ParseStatementHeader
 * reads only the first statement: its message id, creation time, account identifier, opening and
 * closing balances and total. ParseStatementRows walks the booked entries of every statement and
 * gives one shared, increasing NodeOrder to batches, transaction rows and charge rows. Each
 * transaction row or batch resolves its account currency, transaction currency, amount and
 * exchange rate through a chain of helpers. When the two currencies differ and no rate can be
 * found in exchange details or derived from amounts, a LocalizableException stops the import.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt053;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08
{
    public class CashManagement053 : AccountStatementParserBase<Document>
    {
        public CashManagement053(IDataProvider dataProvider) : base(dataProvider)
        {
        }

        /// <summary>
        /// Namespace URI for camt.053 version 001.08, returned through the base class's NameSpace
        /// override.
        /// </summary>
        protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.053.001.08";

        protected override string GetSuitableRootElementName()
        {
            return "BkToCstmrStmt";
        }

        protected override string GetSuitableNamespacePostfix()
        {
            return "001.08";
        }

        /// <summary>
        /// Only Stmt[0] is read here, so for a document with several statements the header
        /// describes the first one.
        /// </summary>
        public override AccountStatementData ParseStatementHeader()
        {
            var result = new AccountStatementData
            {
                Id = document.BkToCstmrStmt.GrpHdr.MsgId,
                Date = document.BkToCstmrStmt.GrpHdr.CreDtTm,
                Type = PaymentStatementType.Camt053
            };

            // The account Id choice holds a string only in its IBAN form; for any other identifier
            // type AccountIban stays unset.
            if (document.BkToCstmrStmt.Stmt[0].Acct.Id.Item is string idItem)
            {
                result.AccountIban = idItem;
            }

            result.OpeningBalance = null;
            result.ClosingBalance = null;

            // Balances are signed: a DBIT balance is negated, so an OPBD of 500 marked DBIT
            // becomes -500. If OPBD or CLBD appears more than once, the last one wins.
            foreach (var balance in document.BkToCstmrStmt.Stmt[0].Bal)
            {
                switch (balance.Tp.CdOrPrtry.Item)
                {
                    case "OPBD":
                        result.OpeningBalance = balance.CdtDbtInd == CreditDebitCode.DBIT ? -balance.Amt.Value : balance.Amt.Value;
                        break;
                    case "CLBD":
                        result.ClosingBalance = balance.CdtDbtInd == CreditDebitCode.DBIT ? -balance.Amt.Value : balance.Amt.Value;
                        break;
                }
            }

            // The null-conditional chain gives null when the transaction summary or any of its
            // parts is missing, which sends the header into the balance-based fallback.
            var ttlNetNtryAmt = document.BkToCstmrStmt.Stmt[0].TxsSummry?.TtlNtries?.TtlNetNtry?.Amt;
            if (ttlNetNtryAmt.HasValue)
            {
                // we try to get header amount from document
                result.TotalAmount = ttlNetNtryAmt.Value;
                result.TotalAmountType = CreditDebitCodeToTransactionType(document.BkToCstmrStmt.Stmt[0].TxsSummry.TtlNtries.TtlNetNtry.CdtDbtInd);
            }
            else
            {
                // calculate from opening and closing balance
                if (result.OpeningBalance != null && result.ClosingBalance != null)
                {
                    // Worked example: opening 1000 and closing 750 give TotalAmount 250 and,
                    // because 750 - 1000 < 0, type Debit. If either balance is missing,
                    // TotalAmount and TotalAmountType stay unset.
                    result.TotalAmount = Math.Abs(result.ClosingBalance.Value - result.OpeningBalance.Value);
                    result.TotalAmountType = result.ClosingBalance.Value - result.OpeningBalance.Value < 0 ? BankTransactionType.Debit : BankTransactionType.Credit;
                }
            }

            return result;
        }

        public override AccountStatementRowsData ParseStatementRows()
        {
            // One counter for the whole document, so NodeOrder is unique and follows document
            // order across every batch, row and charge produced below.
            int order = 1;
            var rows = new System.Collections.Generic.List<AccountStatementDataRow>();
            var batches = new System.Collections.Generic.List<AccountStatementDataBatch>();

            foreach (var statement in document.BkToCstmrStmt.Stmt)
            {
                if (statement?.Ntry is null) continue;
                foreach (var reportEntry in statement.Ntry)
                {
                    // Entries whose status item is anything other than BOOK (pending, for example)
                    // are skipped entirely.
                    if (reportEntry.Sts.Item != "BOOK") continue;

                    if (reportEntry.NtryDtls is null)
                    {
                        // An entry with no details makes a batch only when it carries
                        // additional-info indicator data, and GetBatchData is then called with a
                        // null batch.
                        if (reportEntry.AddtlInfInd != null)
                        {
                            var batch = GetBatchData(null, reportEntry);
                            batch.NodeOrder = order;
                            order++;
                            batches.Add(batch);
                        }
                    }
                    else
                    {
                        foreach (var entryDetail in reportEntry.NtryDtls)
                        {
                            System.Collections.Generic.List<AccountStatementDataRow> rowsTarget = rows;
                            // A batch node is created for a detail only when it has batch info or
                            // the entry has an additional-info indicator, and only when the detail
                            // has no transaction details.
                            if (entryDetail.Btch != null || reportEntry.AddtlInfInd != null)
                            {
                                if (entryDetail.TxDtls is null)
                                {
                                    var batch = GetBatchData(entryDetail.Btch, reportEntry);
                                    batch.NodeOrder = order;
                                    order++;
                                    batches.Add(batch);
                                    rowsTarget = batch.Rows;
                                }
                            }

                            if (entryDetail.TxDtls is null)
                                continue;

                            // Each transaction row is followed directly by its charge rows, so a
                            // transaction numbered 5 with two charges yields orders 5, 6 and 7.
                            foreach (var transaction in entryDetail.TxDtls)
                            {
                                var row = GetRowData(transaction, reportEntry);
                                row.NodeOrder = order;
                                order++;
                                rowsTarget.Add(row);

                                if (transaction.Chrgs?.Rcrd != null)
                                {
                                    foreach (var charge in transaction.Chrgs?.Rcrd)
                                    {
                                        row = GetRowData(charge, reportEntry);
                                        row.NodeOrder = order;
                                        order++;
                                        rowsTarget.Add(row);
                                    }
                                }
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
        /// Builds one row for a transaction. Type, dates, bank transaction code, additional info
        /// and the reversal flag come from the enclosing entry; references, amounts and parties
        /// come from the transaction.
        /// </summary>
        private AccountStatementDataRow GetRowData(EntryTransaction10 transaction, ReportEntry10 reportEntry)
        {
            var resultRow = new AccountStatementDataRow { TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd) };

            if (transaction.Refs != null)
                resultRow.UniqId = transaction.Refs.EndToEndId;

            resultRow.BookingDate = GetDateTime(reportEntry.BookgDt);
            resultRow.ValueDate = GetDateTime(reportEntry.ValDt);

            LoadTransactionAmountAndCurrencyData(transaction, reportEntry, resultRow);

            if (transaction.RmtInf != null)
            {
                // Only the first structured remittance block is read, and only when it has
                // creditor reference info.
                if (transaction.RmtInf.Strd?[0]?.CdtrRefInf != null)
                {
                    resultRow.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
                    resultRow.CreditorReferenceInformationType = GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
                    resultRow.AdditionalCreditorReferenceInformation = GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
                }

                if (transaction.RmtInf.Ustrd != null)
                {
                    // Unstructured remittance lines are concatenated with no separator between
                    // them.
                    var builder = new StringBuilder();
                    for (int i = 0; i < transaction.RmtInf.Ustrd.Length; i++)
                    {
                        builder.Append(transaction.RmtInf.Ustrd[i]);
                    }

                    resultRow.UnstructuredCreditorReferenceInformation = builder.ToString();
                }
            }

            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

            if (transaction.RltdPties != null)
            {
                // Party choices are read only when they hold a PartyIdentification135, so other
                // party forms leave name and address empty.
                if (transaction.RltdPties.Dbtr?.Item is PartyIdentification135 debtor)
                {
                    resultRow.DebtorName = debtor.Nm;
                    if (debtor.PstlAdr != null)
                        resultRow.DebtorAddress = GetAddress(debtor.PstlAdr);
                }

                if (transaction.RltdPties.Cdtr?.Item is PartyIdentification135 creditor)
                {
                    resultRow.CreditorName = creditor.Nm;
                    if (creditor.PstlAdr != null)
                        resultRow.CreditorAddress = GetAddress(creditor.PstlAdr);
                }
            }

            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
            // IsReversal is true only when the indicator is both specified and true, because an
            // unspecified bool defaults to false.
            resultRow.IsReversal = reportEntry.RvslIndSpecified && reportEntry.RvslInd;

            return resultRow;
        }

        /// <summary>
        /// A missing date gives DateTime.MinValue. Otherwise the choice's ItemElementName decides
        /// whether Item is cast to the date-time type or the date-only type before it is converted
        /// to the DateTime return value.
        /// </summary>
        private DateTime GetDateTime(DateAndDateTime2Choice dateAndDateTime2Choice)
        {
            if (dateAndDateTime2Choice == null)
            {
                return DateTime.MinValue;
            }

            if (dateAndDateTime2Choice.ItemElementName == ItemChoiceType12.DtTm)
            {
                return (Nortavex.Business.Finance.Messages.Iso8601DateTime) dateAndDateTime2Choice.Item;
            }

            return (Nortavex.Business.Finance.Messages.IsoDate) dateAndDateTime2Choice.Item;
        }

        /// <summary>
        /// The account currency always comes from the entry amount. The transaction currency and
        /// amount come from the preferred amount details (see LoadTransactionAmountAndCurrency) or,
        /// failing those, from the transaction's own Amt.
        /// </summary>
        private void LoadTransactionAmountAndCurrencyData(EntryTransaction10 transaction, ReportEntry10 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;

            var amount = 0m;

            var transactionAmount = LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
            if (transactionAmount != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transactionAmount.Amt.Ccy);
                amount = transactionAmount.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(transaction.Amt.Ccy);
                amount = transaction.Amt.Value;
            }

            resultRow.Amount = amount;

            // When the two currencies match, the rate is 1 and the counter-value amount, if
            // present, replaces the amount chosen above.
            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1.0m;
                if (resultRow.AccountCurrencyAmount != null)
                    resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
            }
            else
            {
                // The account currency is passed as the target and the transaction currency as the
                // source, so the rate converts transaction currency into account currency.
                var exchangeRate = LoadExchangeRate(transaction, reportEntry, transactionAmount, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
                if (exchangeRate != null)
                {
                    resultRow.ExchangeRate = exchangeRate.Value;
                }
                else
                {
                    throw new LocalizableException("FinancialStatementParseNoExchangeRate",
                        "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
                }
            }
        }

        /// <summary>
        /// Batch counterpart of LoadTransactionAmountAndCurrencyData that works only from the
        /// entry. Unlike the transaction version, it never overwrites Amount with the counter-value
        /// amount when the currencies match.
        /// </summary>
        private void LoadBatchAmountAndCurrencyData(ReportEntry10 reportEntry, AccountStatementDataRowBase resultRow)
        {
            resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
            resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;

            var entryAmount = LoadEntryAmountAndCurrency(reportEntry);
            if (entryAmount != null)
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(entryAmount.Amt.Ccy);
                resultRow.Amount = entryAmount.Amt.Value;
            }
            else
            {
                resultRow.TransactionCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
                resultRow.Amount = reportEntry.Amt.Value;
            }

            if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
            {
                resultRow.ExchangeRate = 1.0m;
                return;
            }

            // A null transaction makes LoadExchangeRate fall back to the entry's own Amt when it
            // derives a rate from amounts.
            var exchangeRate = LoadExchangeRate(null, reportEntry, entryAmount, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
            if (exchangeRate != null)
            {
                resultRow.ExchangeRate = exchangeRate.Value;
            }
            else
            {
                throw new LocalizableException("FinancialStatementParseNoExchangeRate",
                    "Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
            }
        }

        private AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(CreditDebitCode creditDebitCode, EntryTransaction10 transaction)
        {
            // Debit entries prefer the instructed amount and then the transaction amount; credit
            // entries consider only the transaction amount. Null is returned when neither is
            // present.
            var items = creditDebitCode == CreditDebitCode.DBIT ?
                new[] { transaction?.AmtDtls?.InstdAmt, transaction?.AmtDtls?.TxAmt } :
                new[] { transaction?.AmtDtls?.TxAmt };
            return items.FirstOrDefault(x => x != null);
        }

        private AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(ReportEntry10 reportEntry)
        {
            // Only the entry's instructed amount is a candidate; null when the entry has no amount
            // details.
            return new[]
                {
                    reportEntry?.AmtDtls?.InstdAmt
                }.FirstOrDefault(x => x != null);
        }

        /// <summary>
        /// Two passes. First, explicit exchange details are tried in the listed order, and the
        /// first one GetExchangeRate accepts wins. Otherwise a rate is derived from plain amounts
        /// by CalculateExchangeRateFromAmounts. The result is null when neither pass succeeds.
        /// </summary>
        private decimal? LoadExchangeRate(EntryTransaction10 transaction, ReportEntry10 reportEntry, AmountAndCurrencyExchangeDetails3 transactionAmountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            var amountDetails = new[]
            {
                transactionAmountDetails
                // do not use everywhere, sometimes exchange rate has oposite direction and could cause bug
                , transaction?.AmtDtls?.CntrValAmt
                , transaction?.AmtDtls?.InstdAmt
                , transaction?.AmtDtls?.TxAmt
                , reportEntry.AmtDtls?.CntrValAmt
                , reportEntry.AmtDtls?.InstdAmt
                , reportEntry.AmtDtls?.TxAmt
            }.Where(x => x != null).Select(x => GetExchangeRate(x, targetCurrencyId, sourceCurrencyId)).FirstOrDefault(x => x != null);

            // The candidate order matters: the caller's chosen details come first, then
            // transaction-level details, then entry-level ones.
            if (amountDetails != null)
                return amountDetails;

            var amounts = new[]
            {
                transaction?.Amt,
                transactionAmountDetails?.Amt
                // do not use everywhere, sometimes exchange rate has oposite direction and could cause bug
                , transaction?.AmtDtls?.CntrValAmt?.Amt,
                transaction?.AmtDtls?.InstdAmt?.Amt,
                transaction?.AmtDtls?.TxAmt?.Amt,
                transaction == null ? reportEntry.Amt : null,
            }.Where(x => x != null);

            // Entry Amt is a candidate only in the batch case (transaction null), so transaction
            // rows never mix in the entry total.
            return CalculateExchangeRateFromAmounts(amounts, targetCurrencyId, sourceCurrencyId);
        }

        /// <summary>
        /// Accepts an exchange record only when it has a source currency and a rate. Its target
        /// currency falls back to the amount's currency.
        /// </summary>
        private decimal? GetExchangeRate(AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            if (amountDetails?.CcyXchg?.SrcCcy == null || amountDetails?.CcyXchg?.XchgRate == null)
            {
                return null;
            }

            var transactionCurrency = amountDetails.CcyXchg?.TrgtCcy ?? amountDetails.Amt?.Ccy;
            if (transactionCurrency == null)
            {
                return null;
            }

            var trllatCurrencyId = GetCurrencyId(transactionCurrency);
            var transactionCurrencyId = GetCurrencyId(amountDetails.CcyXchg.SrcCcy);

            // Without a unit currency, the rate is accepted only in the exact direction
            // exchange-target = account currency and exchange-source = transaction currency, and
            // it is returned unchanged.
            var unitCurrency = amountDetails.CcyXchg?.UnitCcy;
            if (unitCurrency == null)
            {
                if (GetCurrencyId(transactionCurrency) == targetCurrencyId && GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId)
                {
                    return amountDetails.CcyXchg?.XchgRate;
                }

                return null;
            }

            // With a unit currency, the pair may match in either direction; any other currency
            // pair is rejected.
            if (trllatCurrencyId != targetCurrencyId || transactionCurrencyId != sourceCurrencyId)
            {
                if (trllatCurrencyId != sourceCurrencyId || transactionCurrencyId != targetCurrencyId)
                {
                    //source or target mismatch
                    return null;
                }
            }

            // Example with account EUR and transaction USD: unit USD at rate 0.9 returns 0.9; unit
            // EUR at rate 1.1 returns 1/1.1, about 0.909. A unit currency matching neither gives
            // null.
            var unitCurrencyId = GetCurrencyId(unitCurrency);
            if (unitCurrencyId == sourceCurrencyId)
            {
                return amountDetails.CcyXchg.XchgRate;
            }

            if (unitCurrencyId == targetCurrencyId)
            {
                return 1.0m / amountDetails.CcyXchg.XchgRate;
            }

            return null;
        }

        /// <summary>
        /// Divides the first amount in the account currency by the first amount in the transaction
        /// currency. For example, 90 EUR and 100 USD, with EUR as the account currency, give 0.9.
        /// It returns null if either amount is missing or the transaction-currency amount is zero.
        /// </summary>
        private decimal? CalculateExchangeRateFromAmounts(System.Collections.Generic.IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails, long targetCurrencyId, long sourceCurrencyId)
        {
            var targetAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;
            var sourceAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;
            if (targetAmount == null || sourceAmount == null || sourceAmount == 0.0m)
                return null;

            return targetAmount / sourceAmount;
        }

        /// <summary>
        /// The batch argument may be null (entries without details). Type, id and count then come
        /// only from the entry, or are left unset.
        /// </summary>
        private AccountStatementDataBatch GetBatchData(BatchInformation2 batch, ReportEntry10 reportEntry)
        {
            var resultRow = new AccountStatementDataBatch();

            // The batch's own credit/debit indicator overrides the entry's only when it is flagged
            // as specified.
            if (batch is { CdtDbtIndSpecified: true })
            {
                resultRow.TransactionType = CreditDebitCodeToTransactionType(batch.CdtDbtInd);
            }
            else
            {
                resultRow.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
            }

            if (batch is not null)
            {
                // PmtInfId is preferred over MsgId for the batch id.
                if (batch.PmtInfId is not null)
                {
                    resultRow.UniqId = batch.PmtInfId;
                }
                else if (batch.MsgId is not null)
                {
                    resultRow.UniqId = batch.MsgId;
                }

                // A transaction count that is not a valid integer is ignored, and
                // NumberOfTransactions stays unset.
                if (batch.NbOfTxs is not null && int.TryParse(batch.NbOfTxs, out var numberOfTransactions))
                {
                    resultRow.NumberOfTransactions = numberOfTransactions;
                }
            }

            resultRow.BookingDate = GetDateTime(reportEntry.BookgDt);
            resultRow.ValueDate = GetDateTime(reportEntry.ValDt);

            LoadBatchAmountAndCurrencyData(reportEntry, resultRow);

            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;

            resultRow.MessageId = reportEntry.AddtlInfInd?.MsgId;

            return resultRow;
        }

        /// <summary>
        /// Charge rows default to Debit when no indicator is specified. The charge amount is
        /// treated as being in the account currency at rate 1, and a charge with no amount leaves
        /// all amount fields unset.
        /// </summary>
        private AccountStatementDataRow GetRowData(ChargesRecord3 charge, ReportEntry10 reportEntry)
        {
            var resultRow = new AccountStatementDataRow
            {
                TransactionType = charge.CdtDbtIndSpecified ? CreditDebitCodeToTransactionType(charge.CdtDbtInd) : BankTransactionType.Debit
            };

            resultRow.BookingDate = GetDateTime(reportEntry.BookgDt);
            resultRow.ValueDate = GetDateTime(reportEntry.ValDt);

            if (charge.Amt != null)
            {
                resultRow.Amount = charge.Amt.Value;
                resultRow.AccountCurrencyAmount = resultRow.Amount;
                resultRow.AccountCurrencyId = GetCurrencyId(charge.Amt.Ccy);
                resultRow.TransactionCurrencyId = resultRow.AccountCurrencyId;
                resultRow.ExchangeRate = 1.0m;
            }

            resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);

            resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;

            resultRow.IsCharge = true;

            return resultRow;
        }

        /// <summary>
        /// Returns null when the domain part is missing. Otherwise the family code and sub-family
        /// code are concatenated with no separator, and for a charge with a proprietary type its Id
        /// is appended after a space.
        /// </summary>
        private string GetBankTransactionCode(BankTransactionCodeStructure4 bkTxCd, ChargeType3Choice tp = null)
        {
            if (bkTxCd.Domn is null) return null;

            string bankTransactionCode = bkTxCd.Domn.Fmly.Cd + bkTxCd.Domn.Fmly.SubFmlyCd;

            if (tp?.Item is GenericIdentification3 generic)
            {
                bankTransactionCode += " " + generic.Id;
            }

            return bankTransactionCode;
        }

        /// <summary>
        /// Non-empty parts are joined with ", " in the order country, town, postcode, street,
        /// building number, and the result is passed through Truncate with a limit of 250.
        /// </summary>
        private string GetAddress(PostalAddress24 pstlAdr)
        {
            var result = new System.Collections.Generic.List<string>();
            if (!string.IsNullOrEmpty(pstlAdr.Ctry))
                result.Add(pstlAdr.Ctry);
            if (!string.IsNullOrEmpty(pstlAdr.TwnNm))
                result.Add(pstlAdr.TwnNm);
            if (!string.IsNullOrEmpty(pstlAdr.PstCd))
                result.Add(pstlAdr.PstCd);
            if (!string.IsNullOrEmpty(pstlAdr.StrtNm))
                result.Add(pstlAdr.StrtNm);
            if (!string.IsNullOrEmpty(pstlAdr.BldgNb))
                result.Add(pstlAdr.BldgNb);

            return Business.Finance.Messages.Utils.PaymentGeneratorUtils.Truncate(string.Join(", ", result), 250);
        }

        /// <summary>
        /// Every code other than CRDT maps to Debit.
        /// </summary>
        private BankTransactionType CreditDebitCodeToTransactionType(CreditDebitCode code)
        {
            return code == CreditDebitCode.CRDT ? BankTransactionType.Credit : BankTransactionType.Debit;
        }

        /// <summary>
        /// A string code maps to Qr only for QRR (case-insensitive). A non-string item is read as
        /// DocumentType3Code, and only SCOR maps to Scor; everything else is Unknown.
        /// </summary>
        private CreditorReferenceType GetCreditorReferenceCode(CreditorReferenceInformation2 cri)
        {
            if (cri.Tp?.CdOrPrtry?.Item is null)
            {
                return CreditorReferenceType.Unknown;
            }

            if (cri.Tp.CdOrPrtry.Item is string stringItem)
            {
                if ("QRR".Equals(stringItem, StringComparison.InvariantCultureIgnoreCase))
                {
                    return CreditorReferenceType.Qr;
                }
            }
            else if ((DocumentType3Code)cri.Tp.CdOrPrtry.Item == DocumentType3Code.SCOR)
            {
                return CreditorReferenceType.Scor;
            }

            return CreditorReferenceType.Unknown;
        }

        /// <summary>
        /// Additional remittance lines are joined with single spaces; null is returned when there
        /// are none, so an empty array and a missing one look the same.
        /// </summary>
        private string GetAdditionalCreditorReferenceCode(StructuredRemittanceInformation16 sri)
        {
            if (sri.AddtlRmtInf != null && sri.AddtlRmtInf.Length > 0)
            {
                return string.Join(" ", sri.AddtlRmtInf);
            }
            return null;
        }

    }
}
