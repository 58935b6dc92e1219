/*
 * Checks the ISO 20022 statement parsers that the factory picks from the XML text, covering
 * camt.053 statements and camt.054 notifications in several schema versions. Each test parses a
 * header and the statement rows, which split into single transaction rows and batches. Amounts,
 * currencies, exchange rates and dates are checked as the parser derives them from entries,
 * transaction details and charges. Currency codes resolve to ids through a calculator registered
 * once in the static constructor, and an unknown schema version is refused with a localizable
 * exception.
 */
using System;
using System.Linq;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.CashManagement.Iso20022;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class AccountStatementParserTests
    {
        /// <summary>
        /// Runs once before the first test of the class, so the container holds the calculator
        /// before any parser is created.
        /// </summary>
        static AccountStatementParserTests()
        {
            // The parser factory looks currencies up through the registered calculator.
            ContainerFactory.RegisterInstance<ICurrencyCalculator>(c => CurrencyCalculator.CreateTestInstance(new TestCurrencies()));
        }

        /// <summary>
        /// Holds two entries: a booked credit with full transaction details, and a pending debit
        /// without dates or details that the tests expect to yield no row.
        /// </summary>
        private const string Camt053V02 = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.02"">
  <BkToCstmrStmt>
    <GrpHdr><MsgId>STMT-2024-03</MsgId><CreDtTm>2024-03-31T18:30:00</CreDtTm></GrpHdr>
    <Stmt>
      <Id>1</Id>
      <Acct><Id><IBAN>CH9300762011623852957</IBAN></Id><Ccy>CHF</Ccy></Acct>
      <Bal><Tp><CdOrPrtry><Cd>OPBD</Cd></CdOrPrtry></Tp><Amt Ccy=""CHF"">1000.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><Dt><Dt>2024-03-01</Dt></Dt></Bal>
      <Bal><Tp><CdOrPrtry><Cd>CLBD</Cd></CdOrPrtry></Tp><Amt Ccy=""CHF"">1250.50</Amt><CdtDbtInd>CRDT</CdtDbtInd><Dt><Dt>2024-03-31</Dt></Dt></Bal>
      <Ntry>
        <Amt Ccy=""CHF"">250.50</Amt><CdtDbtInd>CRDT</CdtDbtInd><Sts>BOOK</Sts>
        <BookgDt><Dt>2024-03-15</Dt></BookgDt><ValDt><Dt>2024-03-16</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>RCDT</Cd><SubFmlyCd>VCOM</SubFmlyCd></Fmly></Domn></BkTxCd>
        <NtryDtls><TxDtls>
          <Refs><EndToEndId>E2E-1</EndToEndId></Refs>
          <AmtDtls><TxAmt><Amt Ccy=""CHF"">250.50</Amt></TxAmt></AmtDtls>
          <RltdPties><Dbtr><Nm>Muster AG</Nm><PstlAdr><StrtNm>Bahnhofstrasse</StrtNm><BldgNb>12</BldgNb><PstCd>8001</PstCd><TwnNm>Zuerich</TwnNm><Ctry>CH</Ctry></PstlAdr></Dbtr></RltdPties>
          <RmtInf><Strd><CdtrRefInf><Tp><CdOrPrtry><Prtry>QRR</Prtry></CdOrPrtry></Tp><Ref>210000000003139471430009017</Ref></CdtrRefInf></Strd></RmtInf>
        </TxDtls></NtryDtls>
        <AddtlNtryInf>QR payment</AddtlNtryInf>
      </Ntry>
      <Ntry>
        <Amt Ccy=""CHF"">99.00</Amt><CdtDbtInd>DBIT</CdtDbtInd><Sts>PDNG</Sts>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>ICDT</Cd><SubFmlyCd>AUTT</SubFmlyCd></Fmly></Domn></BkTxCd>
      </Ntry>
    </Stmt>
  </BkToCstmrStmt>
</Document>";

        // Another namespace spelling of camt.054.001.08; the parser moves it to the
        // ISO namespace before reading.
        private const string Camt054V08 = @"<Document xmlns=""http://www.six-interbank-clearing.com/de/camt.054.001.08"">
  <BkToCstmrDbtCdtNtfctn>
    <GrpHdr><MsgId>NTF-7</MsgId><CreDtTm>2024-04-02T08:00:00</CreDtTm></GrpHdr>
    <Ntfctn>
      <Id>7</Id>
      <Acct><Id><IBAN>CH5604835012345678009</IBAN></Id></Acct>
      <Ntry>
        <Amt Ccy=""CHF"">97.00</Amt><CdtDbtInd>DBIT</CdtDbtInd><Sts><Cd>BOOK</Cd></Sts>
        <BookgDt><DtTm>2024-04-02T10:15:00</DtTm></BookgDt><ValDt><Dt>2024-04-03</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>ICDT</Cd><SubFmlyCd>XBCT</SubFmlyCd></Fmly></Domn></BkTxCd>
        <NtryDtls><TxDtls>
          <Refs><EndToEndId>E2E-EUR</EndToEndId></Refs>
          <AmtDtls><InstdAmt><Amt Ccy=""EUR"">100.00</Amt><CcyXchg><SrcCcy>EUR</SrcCcy><TrgtCcy>CHF</TrgtCcy><XchgRate>0.95</XchgRate></CcyXchg></InstdAmt></AmtDtls>
          <Chrgs><Rcrd><Amt Ccy=""CHF"">2.00</Amt><CdtDbtInd>DBIT</CdtDbtInd><Tp><Prtry><Id>FEE</Id></Prtry></Tp></Rcrd></Chrgs>
          <RltdPties><Cdtr><Pty><Nm>Lieferant GmbH</Nm></Pty></Cdtr></RltdPties>
        </TxDtls></NtryDtls>
      </Ntry>
    </Ntfctn>
  </BkToCstmrDbtCdtNtfctn>
</Document>";

        /// <summary>
        /// A booked credit whose details hold only a batch block and no transaction details, with a
        /// message id in the additional information indicator.
        /// </summary>
        private const string Camt054V04 = @"<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.054.001.04"">
  <BkToCstmrDbtCdtNtfctn>
    <GrpHdr><MsgId>NTF-4</MsgId><CreDtTm>2024-05-06T07:00:00+02:00</CreDtTm></GrpHdr>
    <Ntfctn>
      <Id>4</Id>
      <Acct><Id><IBAN>CH5604835012345678009</IBAN></Id></Acct>
      <Ntry>
        <Amt Ccy=""CHF"">300.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><Sts>BOOK</Sts>
        <BookgDt><Dt>2024-05-06</Dt></BookgDt><ValDt><Dt>2024-05-06</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>RCDT</Cd><SubFmlyCd>VCOM</SubFmlyCd></Fmly></Domn></BkTxCd>
        <AddtlInfInd><MsgId>CAMT054-ISR-1</MsgId></AddtlInfInd>
        <NtryDtls><Btch><PmtInfId>ISR-BATCH-1</PmtInfId><NbOfTxs>3</NbOfTxs></Btch></NtryDtls>
      </Ntry>
    </Ntfctn>
  </BkToCstmrDbtCdtNtfctn>
</Document>";

        // A batch entry in CHF whose instructed amount is in EUR, without an exchange block.
        private const string Camt053V04ForeignBatch = @"<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.04"">
  <BkToCstmrStmt>
    <GrpHdr><MsgId>STMT-4</MsgId><CreDtTm>2024-06-03T07:00:00</CreDtTm></GrpHdr>
    <Stmt>
      <Id>4</Id>
      <Acct><Id><IBAN>CH9300762011623852957</IBAN></Id></Acct>
      <Ntry>
        <Amt Ccy=""CHF"">95.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><Sts>BOOK</Sts>
        <BookgDt><Dt>2024-06-03</Dt></BookgDt><ValDt><Dt>2024-06-03</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>RCDT</Cd><SubFmlyCd>VCOM</SubFmlyCd></Fmly></Domn></BkTxCd>
        <AddtlInfInd><MsgId>CAMT054-EUR-1</MsgId></AddtlInfInd>
        <AmtDtls><InstdAmt><Amt Ccy=""EUR"">100.00</Amt></InstdAmt></AmtDtls>
        <NtryDtls><Btch><PmtInfId>EUR-BATCH-1</PmtInfId><NbOfTxs>2</NbOfTxs></Btch></NtryDtls>
      </Ntry>
    </Stmt>
  </BkToCstmrStmt>
</Document>";

        /// <summary>
        /// The factory picks the parser from the XML text itself and throws for text it cannot
        /// place.
        /// </summary>
        private static IAccountStatement Parse(string xml) => new AccountStatementParserFactory().GetAccountStatementParser(xml);

        [Fact]
        public void ReadsStatementHeaderAndBookedRowsOfCamt053()
        {
            var statement = Parse(Camt053V02);

            var header = statement.ParseStatementHeader();
            Assert.Equal("STMT-2024-03", header.Id);
            Assert.Equal(PaymentStatementType.Camt053, header.Type);
            Assert.Equal("CH9300762011623852957", header.AccountIban);
            Assert.Equal(1000.00m, header.OpeningBalance);
            Assert.Equal(1250.50m, header.ClosingBalance);
            // Without a transaction summary the total comes from the balances.
            Assert.Equal(250.50m, header.TotalAmount);
            // Closing 1250.50 minus opening 1000.00 gives the 250.50 credit total.
            Assert.Equal(BankTransactionType.Credit, header.TotalAmountType);

            var rows = statement.ParseStatementRows();
            // Only the booked entry becomes a row; the pending one is left out.
            var row = Assert.Single(rows.Rows);
            Assert.Empty(rows.Batches);
            // The row's unique id is the end-to-end reference from its transaction details.
            Assert.Equal("E2E-1", row.UniqId);
            Assert.Equal(BankTransactionType.Credit, row.TransactionType);
            Assert.Equal(250.50m, row.Amount);
            // Transaction and account currency are both CHF here, so the rate is 1.
            Assert.Equal(1m, row.ExchangeRate);
            Assert.Equal(TestCurrencies.Chf, row.AccountCurrencyId);
            Assert.Equal(new DateTime(2024, 3, 15), row.BookingDate);
            Assert.Equal(new DateTime(2024, 3, 16), row.ValueDate);
            // The proprietary type code QRR maps to the Qr reference type.
            Assert.Equal(CreditorReferenceType.Qr, row.CreditorReferenceInformationType);
            Assert.Equal("210000000003139471430009017", row.CreditorReferenceInformation);
            Assert.Equal("Muster AG", row.DebtorName);
            // The address joins country, town, postal code, street and building number with
            // commas, in that order.
            Assert.Equal("CH, Zuerich, 8001, Bahnhofstrasse, 12", row.DebtorAddress);
            // Family code and subfamily code are joined with no separator.
            Assert.Equal("RCDTVCOM", row.BankTransactionCode);
        }

        [Fact]
        public void ReadsForeignCurrencyDebitWithChargeOfCamt054()
        {
            // This notification wraps its status in a Cd element and gives the booking date as a
            // date-time, and both are still read.
            var statement = Parse(Camt054V08);

            var header = statement.ParseStatementHeader();
            Assert.Equal(PaymentStatementType.Camt054, header.Type);
            // The header date is the group header's creation time, with the time of day kept.
            Assert.Equal(new DateTime(2024, 4, 2, 8, 0, 0), header.Date);
            // A notification carries no balances, so the opening balance stays null.
            Assert.Null(header.OpeningBalance);

            // The charge comes out as a row of its own, and ordering by NodeOrder puts the payment
            // before it.
            var rows = statement.ParseStatementRows().Rows.OrderBy(x => x.NodeOrder).ToList();
            Assert.Equal(2, rows.Count);

            var payment = rows[0];
            Assert.Equal(BankTransactionType.Debit, payment.TransactionType);
            // Amount and currency come from the instructed amount in EUR, not from the entry's CHF
            // amount. The account currency comes from the entry, since the account block names
            // none.
            Assert.Equal(100.00m, payment.Amount);
            Assert.Equal(TestCurrencies.Eur, payment.TransactionCurrencyId);
            Assert.Equal(TestCurrencies.Chf, payment.AccountCurrencyId);
            // The rate is taken from the exchange block. In the data, 100.00 at 0.95 is 95.00, and
            // adding the 2.00 charge gives the 97.00 entry amount.
            Assert.Equal(0.95m, payment.ExchangeRate);
            Assert.Equal(new DateTime(2024, 4, 2, 10, 15, 0), payment.BookingDate);
            Assert.Equal(new DateTime(2024, 4, 3), payment.ValueDate);
            Assert.Equal("Lieferant GmbH", payment.CreditorName);

            var charge = rows[1];
            Assert.True(charge.IsCharge);
            Assert.Equal(2.00m, charge.Amount);
            // The charge code is the entry's family and subfamily code, then a space, then the
            // charge record's proprietary id.
            Assert.Equal("ICDTXBCT FEE", charge.BankTransactionCode);
        }

        [Fact]
        public void TurnsEntryWithBatchButNoTransactionsIntoBatchOfCamt054()
        {
            // Without transaction details, the batch block turns the whole entry into a batch
            // instead of a row.
            var rows = Parse(Camt054V04).ParseStatementRows();

            Assert.Empty(rows.Rows);
            var batch = Assert.Single(rows.Batches);
            // Batch id, count and message id come from PmtInfId, NbOfTxs and the additional
            // information indicator. Amount, direction and booking date come from the entry.
            Assert.Equal("ISR-BATCH-1", batch.UniqId);
            Assert.Equal(3, batch.NumberOfTransactions);
            Assert.Equal("CAMT054-ISR-1", batch.MessageId);
            Assert.Equal(300.00m, batch.Amount);
            Assert.Equal(BankTransactionType.Credit, batch.TransactionType);
            Assert.Equal(new DateTime(2024, 5, 6), batch.BookingDate);
        }

        [Fact]
        public void ReadsDebitBalanceAsNegativeOfCamt053()
        {
            // Only the indicator of the opening balance is flipped to debit.
            var header = Parse(Camt053V02.Replace(@"1000.00</Amt><CdtDbtInd>CRDT", @"1000.00</Amt><CdtDbtInd>DBIT")).ParseStatementHeader();

            Assert.Equal(-1000.00m, header.OpeningBalance);
            Assert.Equal(1250.50m, header.ClosingBalance);
            // A debit balance reads as negative, so 1250.50 minus -1000.00 gives 2250.50, still a
            // credit total.
            Assert.Equal(2250.50m, header.TotalAmount);
            Assert.Equal(BankTransactionType.Credit, header.TotalAmountType);
        }

        [Fact]
        public void DerivesBatchRateFromEntryAmountOfCamt053()
        {
            // The entry has no exchange block, so the rate is derived: the 95.00 CHF entry amount
            // over the 100.00 EUR instructed amount gives 0.95.
            var batch = Assert.Single(Parse(Camt053V04ForeignBatch).ParseStatementRows().Batches);

            Assert.Equal("EUR-BATCH-1", batch.UniqId);
            Assert.Equal(100.00m, batch.Amount);
            Assert.Equal(TestCurrencies.Eur, batch.TransactionCurrencyId);
            Assert.Equal(TestCurrencies.Chf, batch.AccountCurrencyId);
            Assert.Equal(0.95m, batch.ExchangeRate);
        }

        [Fact]
        public void RefusesFilesOfNoKnownVersion()
        {
            // Only the version inside the namespace is changed, and the factory refuses the
            // document while picking a parser.
            var ex = Assert.Throws<LocalizableException>(() => Parse(Camt053V02.Replace("camt.053.001.02", "camt.053.001.99")));
            Assert.Equal("Iso20022ParseFail", ex.LocalizableMessage.TranslationKey);
            Assert.Throws<LocalizableException>(() => Parse(""));
        }
    }
}
