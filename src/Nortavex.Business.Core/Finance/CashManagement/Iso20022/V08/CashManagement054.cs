/*
 * Turns a camt.054 debit/credit notification, held in the inherited `document`, into statement
 * header data and into lists of rows and batches. ParseStatementHeader reads the group header and
 * the first notification only. ParseStatementRows walks the booked entries of every notification
 * and numbers rows and batches with one shared counter. Row and batch builders share the date,
 * currency, bank-code and exchange-rate helpers. A rate is taken first from explicit
 * currency-exchange blocks and then derived from two amounts in different currencies; when the
 * currencies differ and neither yields a rate, the import fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054;
using CreditDebitCode = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.CreditDebitCode;
using StructuredRemittanceInformation = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.StructuredRemittanceInformation16;
using DocumentType3Code = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.DocumentType3Code;
using Document = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.Document;
using ReportEntry = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.ReportEntry10;
using BatchInformation = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.BatchInformation2;
using AccountStatement = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.ReportEntry10;
using ChargesRecord = Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054.ChargesRecord3;
using Iso8601DateTime = Nortavex.Business.Finance.Messages.Iso8601DateTime;
using Utils = Nortavex.Business.Finance.Messages.Utils.PaymentGeneratorUtils;


namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08
{
	/// <summary>
	/// Binds the generic statement parser to the camt.054 version 08 document type and supplies the
	/// namespace and root element name it matches.
	/// </summary>
	public class CashManagement054 : AccountStatementParserBase<Document>
	{
		public CashManagement054(IDataProvider dataProvider)
			: base(dataProvider)
		{
		}

		protected override string NameSpace => "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08";

		protected override string GetSuitableRootElementName() => "BkToCstmrDbtCdtNtfctn";

		protected override string GetSuitableNamespacePostfix() => "001.08";

		public override AccountStatementData ParseStatementHeader()
		{
			// CreDtTm is turned into a DateTime by an explicit cast, and the statement type is
			// fixed to Camt054 whatever the content.
			var result = new AccountStatementData
			{
				Id = document.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId,
				Date = (DateTime)document.BkToCstmrDbtCdtNtfctn.GrpHdr.CreDtTm,
				Type = PaymentStatementType.Camt054
			};

			// Only the first notification's account is read. The IBAN is set only when the account
			// id choice holds a string; any other id form leaves AccountIban unset.
			if (document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].Acct.Id.Item is string accountIban)
			{
				result.AccountIban = accountIban;
			}

			// These notifications carry no balances, so both balances are set to null explicitly.
			result.OpeningBalance = null;
			result.ClosingBalance = null;

			// The null-conditional chain gives a decimal? that is null when any link is missing,
			// so the total and its type are set together or not at all.
			var totalAmount = document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry?.TtlNtries?.TtlNetNtry?.Amt;
			if (totalAmount.HasValue)
			{
				result.TotalAmount = totalAmount.Value;
				result.TotalAmountType = CreditDebitCodeToTransactionType(document.BkToCstmrDbtCdtNtfctn.Ntfctn[0].TxsSummry.TtlNtries.TtlNetNtry.CdtDbtInd);
			}

			return result;
		}

		public override AccountStatementRowsData ParseStatementRows()
		{
			// One counter shared by rows, charge rows and batches, starting at 1, so NodeOrder
			// records document order across both result lists.
			var index = 1;

			var resultingRows = new List<AccountStatementDataRow>();
			var resultingBatches = new List<AccountStatementDataBatch>();
			foreach (var notification in document.BkToCstmrDbtCdtNtfctn.Ntfctn)
			{
				if (notification?.Ntry == null)
				{
					continue;
				}

				foreach (var entry in notification.Ntry)
				{
					// Only entries with status BOOK are imported; every other status is skipped.
					if (entry.Sts.Item != "BOOK")
					{
						continue;
					}

					// An entry without details becomes an entry-level batch only if AddtlInfInd is
					// present; otherwise it yields nothing.
					if (entry.NtryDtls == null)
					{
						if (entry.AddtlInfInd != null)
						{

							var batch = GetBatchData(null, entry);
							batch.NodeOrder = index;
							index++;
							resultingBatches.Add(batch);
						}
						continue;
					}

					foreach (var entryDetail in entry.NtryDtls)
					{
						// Rows go to the top-level list unless a batch is created below, in which
						// case they are redirected into that batch.
						var getRowsFrom = resultingRows;

						if (entryDetail.Btch != null || entry.AddtlInfInd != null)
						{

							// A batch is created only when there are no transaction details. A
							// detail that has Btch and TxDtls therefore puts its transactions into
							// top-level rows, and no batch is made.
							if (entryDetail.TxDtls == null)
							{
								var batch = GetBatchData(entryDetail.Btch, entry);
								batch.NodeOrder = index;
								index++;
								resultingBatches.Add(batch);
								getRowsFrom = batch.Rows;
							}
						}

						if (entryDetail.TxDtls != null)
						{
							foreach (var transaction in entryDetail.TxDtls)
							{
								var row = GetRowData(transaction, entry);
								row.NodeOrder = index;
								index++;
								getRowsFrom.Add(row);

								// Each charge record becomes its own row right after its
								// transaction, e.g. a transaction at index 3 with two charges
								// gives rows 3, 4 and 5.
								if (transaction.Chrgs?.Rcrd == null)
								{
									continue;
								}

								foreach (var charge in transaction.Chrgs?.Rcrd)
								{
									row = GetRowData(charge, entry);
									row.NodeOrder = index;
									index++;
									getRowsFrom.Add(row);
								}
							}
						}
					}
				}
			}

			return new AccountStatementRowsData
			{
				Rows = resultingRows,
				Batches = resultingBatches
			};
		}

		/// <summary>
		/// Builds a row from one transaction detail, taking direction, dates, bank code and
		/// additional info from the enclosing entry.
		/// </summary>
		private AccountStatementDataRow GetRowData(EntryTransaction10 transaction, AccountStatement reportEntry)
		{
			var resultRow = new AccountStatementDataRow
			{
				TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd)
			};

			if (transaction.Refs != null)
			{
				resultRow.UniqId = transaction.Refs.EndToEndId;
			}

			resultRow.BookingDate = GetDateTime(reportEntry.BookgDt);
			resultRow.ValueDate = GetDateTime(reportEntry.ValDt);

			LoadTransactionAmountAndCurrencyData(transaction, reportEntry, resultRow);

			// Only the first structured remittance block is used for the creditor reference.
			if (transaction.RmtInf != null)
			{
				if (transaction.RmtInf.Strd?[0]?.CdtrRefInf != null)
				{
					resultRow.CreditorReferenceInformation = transaction.RmtInf.Strd[0].CdtrRefInf.Ref;
					resultRow.CreditorReferenceInformationType = GetCreditorReferenceCode(transaction.RmtInf.Strd[0].CdtrRefInf);
					resultRow.AdditionalCreditorReferenceInformation = GetAdditionalCreditorReferenceCode(transaction.RmtInf.Strd[0]);
				}

				if (transaction.RmtInf.Ustrd != null)
				{
					// Unstructured lines are concatenated with no separator between them.
					var unstrdBuilder = new StringBuilder();
					foreach (var ustrdPart in transaction.RmtInf.Ustrd)
					{
						unstrdBuilder.Append(ustrdPart);
					}

					resultRow.UnstructuredCreditorReferenceInformation = unstrdBuilder.ToString();
				}
			}

			resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);

			if (transaction.RltdPties != null)
			{
				// Party names and addresses are read only when the choice item is a
				// PartyIdentification135; other forms are ignored.
				if (transaction.RltdPties.Dbtr?.Item is PartyIdentification135 debtor)
				{
					resultRow.DebtorName = debtor.Nm;
					if (debtor.PstlAdr != null)
					{
						resultRow.DebtorAddress = GetAddress(debtor.PstlAdr);
					}
				}

				if (transaction.RltdPties.Cdtr?.Item is PartyIdentification135 creditor)
				{
					resultRow.CreditorName = creditor.Nm;
					if (creditor.PstlAdr != null)
					{
						resultRow.CreditorAddress = GetAddress(creditor.PstlAdr);
					}
				}
			}

			resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
			// The reversal flag counts only when its Specified companion is set, as the
			// XmlSerializer writes optional value types that way.
			resultRow.IsReversal = reportEntry.RvslIndSpecified && reportEntry.RvslInd;

			return resultRow;
		}

		/// <summary>
		/// A missing date becomes DateTime.MinValue. Otherwise the choice element name decides
		/// whether the item is converted as a date-time or as a plain date.
		/// </summary>
		private DateTime GetDateTime(V08.Camt054.DateAndDateTime2Choice dateAndDateTime2Choice)
		{
			if (dateAndDateTime2Choice == null)
			{
				return DateTime.MinValue;
			}

			return dateAndDateTime2Choice.ItemElementName == ItemChoiceType9.DtTm
				? (DateTime)(Iso8601DateTime)dateAndDateTime2Choice.Item
				: (DateTime)(Messages.IsoDate)dateAndDateTime2Choice.Item;
		}

		/// <summary>
		/// The account currency comes from the entry amount, and the transaction currency and
		/// amount come from the preferred amount details or from the transaction amount. When the
		/// two currencies match, the rate is 1 and the counter value, if present, replaces the
		/// amount. Otherwise a rate is required, or the import throws.
		/// </summary>
		private void LoadTransactionAmountAndCurrencyData(EntryTransaction10 transaction, AccountStatement reportEntry, AccountStatementDataRowBase resultRow)
		{
			resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
			resultRow.AccountCurrencyAmount = transaction.AmtDtls?.CntrValAmt?.Amt.Value;
			decimal amount = 0;
			var transactionCurrencyAndAmount = LoadTransactionAmountAndCurrency(reportEntry.CdtDbtInd, transaction);
			if (transactionCurrencyAndAmount != null)
			{
				resultRow.TransactionCurrencyId = GetCurrencyId(transactionCurrencyAndAmount.Amt.Ccy);
				amount = transactionCurrencyAndAmount.Amt.Value;
			}
			else
			{
				resultRow.TransactionCurrencyId = GetCurrencyId(transaction.Amt.Ccy);
				amount = transaction.Amt.Value;
			}

			resultRow.Amount = amount;

			if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
			{
				resultRow.ExchangeRate = Decimal.One;
				if (resultRow.AccountCurrencyAmount != null)
				{
					resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
				}
			}
			else
			{
				// The account currency is passed as the target and the transaction currency as the
				// source, so the rate converts transaction units into account units.
				var exchangeRateNullable = LoadExchangeRate(transaction, reportEntry, transactionCurrencyAndAmount, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
				if (exchangeRateNullable == null)
				{
					throw new LocalizableException(
						"FinancialStatementParseNoExchangeRate",
						"Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
				}

				resultRow.ExchangeRate = exchangeRateNullable.Value;
			}
		}

		/// <summary>
		/// Same as the transaction version, but only entry-level amount details are used and only
		/// InstdAmt can supply the batch currency.
		/// </summary>
		private void LoadBatchAmountAndCurrencyData(ReportEntry reportEntry, AccountStatementDataRowBase resultRow)
		{
			resultRow.AccountCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
			resultRow.AccountCurrencyAmount = reportEntry.AmtDtls?.CntrValAmt?.Amt.Value;
			var entryCurrencyAndAmount = LoadEntryAmountAndCurrency(reportEntry);
			if (entryCurrencyAndAmount != null)
			{
				resultRow.TransactionCurrencyId = GetCurrencyId(entryCurrencyAndAmount.Amt.Ccy);
				resultRow.Amount = entryCurrencyAndAmount.Amt.Value;
			}
			else
			{
				resultRow.TransactionCurrencyId = GetCurrencyId(reportEntry.Amt.Ccy);
				resultRow.Amount = reportEntry.Amt.Value;
			}

			if (resultRow.AccountCurrencyId == resultRow.TransactionCurrencyId)
			{
				resultRow.ExchangeRate = Decimal.One;
				if (resultRow.AccountCurrencyAmount != null)
				{
					resultRow.Amount = resultRow.AccountCurrencyAmount.Value;
				}
			}
			else
			{
				var exchangeRateNullable = LoadExchangeRate(null, reportEntry, entryCurrencyAndAmount, resultRow.AccountCurrencyId, resultRow.TransactionCurrencyId);
				if (exchangeRateNullable == null)
				{
					throw new LocalizableException(
						"FinancialStatementParseNoExchangeRate",
						"Financial statement can not be imported, because it contains currency, which differs from account currency and does not contain exchange rate");
				}

				resultRow.ExchangeRate = exchangeRateNullable.Value;
			}
		}

		/// <summary>
		/// For debits the instructed amount takes priority over the transaction amount. For credits
		/// only the transaction amount is considered.
		/// </summary>
		private AmountAndCurrencyExchangeDetails3 LoadTransactionAmountAndCurrency(CreditDebitCode creditDebitCode, EntryTransaction10 transaction)
		{
			var amountDetailsCandidates = creditDebitCode == CreditDebitCode.DBIT
				? new[] { transaction?.AmtDtls?.InstdAmt, transaction?.AmtDtls?.TxAmt }
				: new[] { transaction?.AmtDtls?.TxAmt };

			return amountDetailsCandidates.FirstOrDefault(x => x != null);
		}

		private AmountAndCurrencyExchangeDetails3 LoadEntryAmountAndCurrency(ReportEntry reportEntry) => new[] { reportEntry?.AmtDtls?.InstdAmt }.FirstOrDefault(x => x != null);


		/// <summary>
		/// Tries each candidate detail in order, transaction level before entry level, and returns
		/// the first explicit rate that fits the currency pair. Failing that, it derives a rate
		/// from amounts. The entry amount joins that fallback only when there is no transaction, as
		/// in the batch case.
		/// </summary>
		private decimal? LoadExchangeRate(
			EntryTransaction10 transaction,
			ReportEntry reportEntry,
			AmountAndCurrencyExchangeDetails3 transactionAmountDetails,
			long targetCurrencyId,
			long sourceCurrencyId)
		{
			var candidates = new[]
			{
				transactionAmountDetails,
				transaction?.AmtDtls?.CntrValAmt,
				transaction?.AmtDtls?.InstdAmt,
				transaction?.AmtDtls?.TxAmt,
				reportEntry.AmtDtls?.CntrValAmt,
				reportEntry.AmtDtls?.InstdAmt,
				reportEntry.AmtDtls?.TxAmt
			};

			var exchangeRateNullable = candidates
				.Where(x => x != null)
				.Select(x => GetExchangeRate(x, targetCurrencyId, sourceCurrencyId))
				.FirstOrDefault(x => x != null);

			if (exchangeRateNullable != null)
			{
				return exchangeRateNullable;
			}

			var amountCandidates = new[] { transaction?.Amt, transactionAmountDetails?.Amt, transaction?.AmtDtls?.CntrValAmt?.Amt,
				transaction?.AmtDtls?.InstdAmt?.Amt, transaction?.AmtDtls?.TxAmt?.Amt,
				transaction == null ? reportEntry?.Amt : null }.Where(x => x != null);

			return CalculateExchangeRateFromAmounts(amountCandidates, targetCurrencyId, sourceCurrencyId);
		}

		/// <summary>
		/// Needs a source currency and a rate. The value currency is TrgtCcy, falling back to the
		/// amount's currency.
		/// </summary>
		private decimal? GetExchangeRate(AmountAndCurrencyExchangeDetails3 amountDetails, long targetCurrencyId, long sourceCurrencyId)
		{
			if (amountDetails?.CcyXchg?.SrcCcy == null || amountDetails?.CcyXchg?.XchgRate == null)
			{
				return null;
			}

			string valueCurrency = amountDetails.CcyXchg?.TrgtCcy ?? amountDetails.Amt?.Ccy;

			if (valueCurrency == null)
			{
				return null;
			}

			var exchangeRateFrom = GetCurrencyId(valueCurrency);
			var exchangeRateTo = GetCurrencyId(amountDetails.CcyXchg.SrcCcy);
			// Without a unit currency, only the exact direction is accepted (value currency =
			// target, source currency = source), and the rate is returned as given.
			if (amountDetails.CcyXchg?.UnitCcy == null)
			{
				return (GetCurrencyId(valueCurrency) == targetCurrencyId && GetCurrencyId(amountDetails.CcyXchg.SrcCcy) == sourceCurrencyId)
					? amountDetails.CcyXchg?.XchgRate
					: null;
			}

			// With a unit currency, the pair may match in either direction, and the unit currency
			// decides how the rate is oriented.
			if (!(exchangeRateFrom == targetCurrencyId && exchangeRateTo == sourceCurrencyId)
				&& !(exchangeRateFrom == sourceCurrencyId && exchangeRateTo == targetCurrencyId))
			{
				return null;
			}

			var unitId = GetCurrencyId(amountDetails.CcyXchg.UnitCcy);

			// The unit is the source, so the rate already gives target per source unit, e.g.
			// UnitCcy USD rate 0.9 gives 0.9 EUR per USD.
			if (unitId == sourceCurrencyId)
			{
				return amountDetails.CcyXchg.XchgRate;
			}

			// The unit is the target, so the rate is inverted, e.g. UnitCcy EUR rate 1.1 gives
			// 1/1.1 ≈ 0.909 EUR per USD.
			if (unitId == targetCurrencyId)
			{
				return Decimal.One / amountDetails.CcyXchg.XchgRate;
			}

			return null;
		}

		/// <summary>
		/// Takes the first amount in each currency and returns target/source, e.g. 90 EUR and 100
		/// USD give 0.9. Returns null if either amount is missing or the source amount is zero.
		/// </summary>
		private decimal? CalculateExchangeRateFromAmounts(IEnumerable<ActiveOrHistoricCurrencyAndAmount> amountDetails, long targetCurrencyId, long sourceCurrencyId)
		{
			var targetCurrencyAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == targetCurrencyId)?.Value;
			var sourceCurrencyAmount = amountDetails.FirstOrDefault(x => x?.Ccy != null && GetCurrencyId(x.Ccy) == sourceCurrencyId)?.Value;

			return targetCurrencyAmount == null || sourceCurrencyAmount == null || sourceCurrencyAmount == 0
					 ? null
					 : targetCurrencyAmount / sourceCurrencyAmount;
		}

		/// <summary>
		/// The batch info may be null for entries without details. In that case the direction,
		/// amounts and dates all come from the entry.
		/// </summary>
		private AccountStatementDataBatch GetBatchData(BatchInformation batch, AccountStatement reportEntry)
		{
			var resultBatch = new AccountStatementDataBatch();
			if (batch != null && batch.CdtDbtIndSpecified)
			{
				resultBatch.TransactionType = CreditDebitCodeToTransactionType(batch.CdtDbtInd);
			}
			else
			{
				resultBatch.TransactionType = CreditDebitCodeToTransactionType(reportEntry.CdtDbtInd);
			}

			// The batch id prefers the payment information id, then the message id, and is
			// otherwise left unset.
			if (batch != null && batch.PmtInfId != null)
			{
				resultBatch.UniqId = batch.PmtInfId;
			}
			else if (batch != null && batch.MsgId != null)
			{
				resultBatch.UniqId = batch.MsgId;
			}

			// A transaction count that is not numeric is silently left unset.
			if (batch != null && batch.NbOfTxs != null && int.TryParse(batch.NbOfTxs, out var numberOfTransactions))
			{
				resultBatch.NumberOfTransactions = numberOfTransactions;
			}

			resultBatch.BookingDate = GetDateTime(reportEntry.BookgDt);
			resultBatch.ValueDate = GetDateTime(reportEntry.ValDt);

			LoadBatchAmountAndCurrencyData(reportEntry, resultBatch);

			resultBatch.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd);
			resultBatch.AdditionalInfo = reportEntry.AddtlNtryInf;
			// Carries the message id from the additional-info indicator, which is what made this
			// entry a batch.
			resultBatch.MessageId = reportEntry.AddtlInfInd?.MsgId;
			return resultBatch;
		}

		/// <summary>
		/// Builds a row for one charge record, flagged as a charge, with dates and bank code from
		/// the enclosing entry.
		/// </summary>
		private AccountStatementDataRow GetRowData(ChargesRecord charge, AccountStatement reportEntry)
		{
			// A charge without a direction indicator is treated as a debit.
			var resultRow = new AccountStatementDataRow
			{
				TransactionType = charge.CdtDbtIndSpecified
				? CreditDebitCodeToTransactionType(charge.CdtDbtInd)
				: BankTransactionType.Debit
			};

			resultRow.BookingDate = GetDateTime(reportEntry.BookgDt);
			resultRow.ValueDate = GetDateTime(reportEntry.ValDt);


			// The charge amount is taken to be in account currency with rate 1. Without an amount,
			// the currency fields stay at their defaults.
			if (charge.Amt != null)
			{
				resultRow.Amount = charge.Amt.Value;
				resultRow.AccountCurrencyAmount = resultRow.Amount;
				resultRow.AccountCurrencyId = GetCurrencyId(charge.Amt.Ccy);
				resultRow.TransactionCurrencyId = resultRow.AccountCurrencyId;
				resultRow.ExchangeRate = Decimal.One;
			}

			resultRow.BankTransactionCode = GetBankTransactionCode(reportEntry.BkTxCd, charge.Tp);
			resultRow.AdditionalInfo = reportEntry.AddtlNtryInf;
			resultRow.IsCharge = true;
			return resultRow;
		}

		/// <summary>
		/// Joins family code and subfamily code with no separator and, for charges, appends the
		/// charge type id after a space, e.g. "ABCD" + "EFGH" and id "X" give "ABCDEFGH X". Returns
		/// null without a domain.
		/// </summary>
		private string GetBankTransactionCode(BankTransactionCodeStructure4 bkTxCd, ChargeType3Choice tp = null)
		{
			if (bkTxCd.Domn == null)
			{
				return null;
			}

			string transactionDomainCode =
				bkTxCd.Domn.Fmly.Cd + bkTxCd.Domn.Fmly.SubFmlyCd;

			if (tp?.Item is GenericIdentification3 codeStructure)
			{
				transactionDomainCode += " " + codeStructure.Id;
			}

			return transactionDomainCode;
		}

		/// <summary>
		/// Lists the non-empty parts in the order country, town, post code, street, building, joins
		/// them with ", ", and truncates the result to 250 characters.
		/// </summary>
		private string GetAddress(PostalAddress24 pstlAdr)
		{
			var addressSections = new List<string>();

			if (!string.IsNullOrEmpty(pstlAdr.Ctry))
			{
				addressSections.Add(pstlAdr.Ctry);
			}

			if (!string.IsNullOrEmpty(pstlAdr.TwnNm))
			{
				addressSections.Add(pstlAdr.TwnNm);
			}

			if (!string.IsNullOrEmpty(pstlAdr.PstCd))
			{
				addressSections.Add(pstlAdr.PstCd);
			}

			if (!string.IsNullOrEmpty(pstlAdr.StrtNm))
			{
				addressSections.Add(pstlAdr.StrtNm);
			}

			if (!string.IsNullOrEmpty(pstlAdr.BldgNb))
			{
				addressSections.Add(pstlAdr.BldgNb);
			}

			return global::Nortavex.Business.Finance.Messages.Utils.PaymentGeneratorUtils.Truncate(string.Join(", ", addressSections), 250);
		}

		/// <summary>
		/// Every code other than CRDT maps to Debit.
		/// </summary>
		private BankTransactionType CreditDebitCodeToTransactionType(CreditDebitCode code)
		{
			if (code == CreditDebitCode.CRDT)
			{
				return BankTransactionType.Credit;
			}

			return BankTransactionType.Debit;
		}

		/// <summary>
		/// A proprietary string "QRR", in any case, maps to Qr, and the coded value SCOR maps to
		/// Scor. Any other value, or a missing type, gives Unknown.
		/// </summary>
		private CreditorReferenceType GetCreditorReferenceCode(CreditorReferenceInformation2 cri)
		{
			if (cri.Tp?.CdOrPrtry?.Item == null)
			{
				return CreditorReferenceType.Unknown;
			}

			if (cri.Tp.CdOrPrtry.Item is string privateCode)
			{
				if ("QRR".Equals(privateCode, StringComparison.InvariantCultureIgnoreCase))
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
		/// Joins the additional remittance lines with spaces, and returns null when there are none.
		/// </summary>
		private string GetAdditionalCreditorReferenceCode(StructuredRemittanceInformation sri)
		{
			if (sri.AddtlRmtInf != null && sri.AddtlRmtInf.Length > 0)
			{
				return string.Join(" ", sri.AddtlRmtInf);
			}

			return null;
		}
	}
}
