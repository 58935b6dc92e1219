// ISO 20022 camt.054.001.04 message classes for XmlSerializer, holding the elements the statement
// parser reads; other elements of a file are skipped on reading.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V04.Camt054
{
    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class AccountNotification7
    {
        /// <summary>
        /// Every class here carries the camt.054.001.04 namespace in XmlType, so child elements
        /// must be in that namespace to bind. Elements in any other namespace count as unknown to
        /// XmlSerializer and leave these properties at their defaults.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The creation timestamp is held in Iso8601DateTime rather than DateTime, so how the
        /// element text becomes a time value depends on that type.
        /// </summary>
        public Iso8601DateTime CreDtTm { get; set; }

        public CashAccount25 Acct { get; set; }

        public TotalTransactions4 TxsSummry { get; set; }

        /// <summary>
        /// With XmlElement on the array, entries are read as repeated Ntry siblings with no wrapper
        /// element. When a notification has no Ntry, the array stays null rather than empty, so
        /// callers must guard before iterating.
        /// </summary>
        [XmlElement("Ntry")]
        public ReportEntry4[] Ntry { get; set; }

        /// <summary>
        /// Free text for the whole notification; it is not tied to any single entry.
        /// </summary>
        public string AddtlNtfctnInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class SupplementaryData1
    {
        /// <summary>
        /// Only the place-and-name text of a supplementary data block is mapped here.
        /// </summary>
        public string PlcAndNm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class GroupHeader58
    {
        /// <summary>
        /// With CreDtTm, this gives the identifier and creation time of the message as a whole,
        /// separate from each notification's own Id and CreDtTm.
        /// </summary>
        public string MsgId { get; set; }

        public Iso8601DateTime CreDtTm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class CashAccount25
    {
        /// <summary>
        /// A choice wrapper, not a plain string: the account number sits one level down, in
        /// Id.Item.
        /// </summary>
        public AccountIdentification4Choice Id { get; set; }

        /// <summary>
        /// This is an account-level currency code kept as raw text; it is not parsed into a
        /// currency id here.
        /// </summary>
        public string Ccy { get; set; }

        public string Nm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class AccountIdentification4Choice
    {
        /// <summary>
        /// Item holds a string when the account is given as IBAN, or a
        /// GenericAccountIdentification1 when it is given as Othr. Callers must test the runtime
        /// type, because reading one variant as the other gives null or an invalid cast.
        /// </summary>
        [XmlElement("IBAN", typeof(string))]
        [XmlElement("Othr", typeof(GenericAccountIdentification1))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class GenericAccountIdentification1
    {
        public string Id { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// The currency is read from the attribute and the number from the element text. For
        /// example, &lt;Amt Ccy="EUR"&gt;12.50&lt;/Amt&gt; gives Ccy "EUR" and Value 12.50.
        /// </summary>
        [XmlAttribute()]
        public string Ccy { get; set; }

        /// <summary>
        /// The text is parsed with XML number rules, so a comma decimal separator such as "12,50"
        /// makes deserialization fail.
        /// </summary>
        [XmlText()]
        public decimal Value { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public enum CreditDebitCode
    {
        /// <summary>
        /// Member names must match the XML text exactly, and any other value makes deserialization
        /// fail. CRDT is member 0, so a CdtDbtInd without a Specified flag reads as CRDT when its
        /// element is missing.
        /// </summary>
        CRDT,
        DBIT,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class TotalTransactions4
    {
        /// <summary>
        /// Only the entry totals of the summary are mapped. With no TxsSummry in the file, this
        /// whole chain is null.
        /// </summary>
        public NumberAndSumOfTransactions4 TtlNtries { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class NumberAndSumOfTransactions4
    {
        /// <summary>
        /// The count stays text as it appears in the file, so any caller that needs a number must
        /// parse it and handle text that doesn't parse.
        /// </summary>
        public string NbOfNtries { get; set; }

        /// <summary>
        /// Sum has no nullable form. SumSpecified below tells a real 0 apart from a missing
        /// element.
        /// </summary>
        public decimal Sum { get; set; }

        /// <summary>
        /// XmlSerializer sets this to true when it reads a Sum element. While it is false, Sum
        /// holds 0 and should not be used, and on writing Sum is left out.
        /// </summary>
        [XmlIgnore()]
        public bool SumSpecified { get; set; }

        /// <summary>
        /// The net amount is always positive. Its direction comes from CdtDbtInd, so a net debit of
        /// 150 is stored as Amt 150 with DBIT.
        /// </summary>
        public AmountAndDirection35 TtlNetNtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class AmountAndDirection35
    {
        /// <summary>
        /// This is a bare decimal with no currency attribute, unlike the entry amounts. Without a
        /// Specified flag, a missing Amt reads as 0.
        /// </summary>
        public decimal Amt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class ReportEntry4
    {
        public string NtryRef { get; set; }

        /// <summary>
        /// The entry amount carries the currency of the entry itself, which may differ from the
        /// amounts inside AmtDtls.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <summary>
        /// There is no Specified companion here, so an entry missing this element is read as a
        /// credit (CRDT).
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }

        public bool RvslInd { get; set; }

        /// <summary>
        /// RvslInd counts only when this is true. Otherwise its false value just means the element
        /// was absent.
        /// </summary>
        [XmlIgnore()]
        public bool RvslIndSpecified { get; set; }

        /// <summary>
        /// Only BOOK, PDNG and INFO are accepted. Any other status text makes deserialization of
        /// the whole document fail.
        /// </summary>
        public ReportEntryStatusCode Sts { get; set; }

        /// <summary>
        /// BookgDt and ValDt may each be given as a date or as a date-time. DateAndDateTimeChoice
        /// records which one was read.
        /// </summary>
        public DateAndDateTimeChoice BookgDt { get; set; }

        public DateAndDateTimeChoice ValDt { get; set; }

        public string AcctSvcrRef { get; set; }

        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        /// <summary>
        /// When this is present, it points to another message that holds the details of the entry,
        /// by message name and id.
        /// </summary>
        public MessageIdentification2 AddtlInfInd { get; set; }

        /// <summary>
        /// These are amount breakdowns at entry level. Each TxDtls transaction below can carry its
        /// own AmtDtls as well.
        /// </summary>
        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        /// <summary>
        /// Detail blocks repeat with no wrapper element. The array is null when an entry has none.
        /// </summary>
        [XmlElement("NtryDtls")]
        public EntryDetails3[] NtryDtls { get; set; }

        /// <summary>
        /// Free text for the entry, separate from the per-transaction AddtlTxInf.
        /// </summary>
        public string AddtlNtryInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public enum ReportEntryStatusCode
    {
        BOOK,
        PDNG,
        INFO,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class DateAndDateTimeChoice
    {
        /// <summary>
        /// Both variants bind to DateTime, so the type alone can't tell them apart. DataType "date"
        /// reads a Dt value with a midnight time, and XmlChoiceIdentifier records the element name
        /// that was read in ItemElementName.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date")]
        [XmlElement("DtTm", typeof(DateTime))]
        [XmlChoiceIdentifier("ItemElementName")]
        public DateTime Item { get; set; }

        /// <summary>
        /// XmlSerializer fills this on reading. On writing, it must name the element to emit, and
        /// it is kept out of the XML itself by XmlIgnore.
        /// </summary>
        [XmlIgnore()]
        public DateAndDateTimeChoiceItemChoiceType ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class BankTransactionCodeStructure4
    {
        /// <summary>
        /// Domn and Prtry are separate and optional, so either, both or neither may be null.
        /// </summary>
        public BankTransactionCodeStructure5 Domn { get; set; }

        public ProprietaryBankTransactionCodeStructure1 Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class BankTransactionCodeStructure5
    {
        /// <summary>
        /// The domain code sits at the top of the three-level bank transaction code, with the
        /// family and sub-family below it in Fmly.
        /// </summary>
        public string Cd { get; set; }

        public BankTransactionCodeStructure6 Fmly { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class BankTransactionCodeStructure6
    {
        public string Cd { get; set; }

        /// <summary>
        /// The sub-family code is kept as its own string. Callers that need a combined code must
        /// join it with the family Cd themselves.
        /// </summary>
        public string SubFmlyCd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class ProprietaryBankTransactionCodeStructure1
    {
        public string Cd { get; set; }

        /// <summary>
        /// Issr names who defined the proprietary code in Cd.
        /// </summary>
        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class MessageIdentification2
    {
        public string MsgNmId { get; set; }

        /// <summary>
        /// MsgNmId names the kind of the referenced message, and MsgId identifies it.
        /// </summary>
        public string MsgId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class AmountAndCurrencyExchange3
    {
        /// <summary>
        /// These four optional views of the amount (instructed, transaction, counter-value and
        /// announced posting) may each carry their own currency and exchange block.
        /// </summary>
        public AmountAndCurrencyExchangeDetails3 InstdAmt { get; set; }

        public AmountAndCurrencyExchangeDetails3 TxAmt { get; set; }

        public AmountAndCurrencyExchangeDetails3 CntrValAmt { get; set; }

        public AmountAndCurrencyExchangeDetails3 AnncdPstngAmt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class AmountAndCurrencyExchangeDetails3
    {
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <summary>
        /// This is null when the amount needs no conversion or the bank gave no rate.
        /// </summary>
        public CurrencyExchange5 CcyXchg { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class CurrencyExchange5
    {
        /// <summary>
        /// The source and target currencies give the direction of XchgRate, so a rate found here
        /// only holds for that currency pair.
        /// </summary>
        public string SrcCcy { get; set; }

        public string TrgtCcy { get; set; }

        public string UnitCcy { get; set; }

        /// <summary>
        /// XchgRate has no Specified companion, so a block without a rate element reads as 0 rather
        /// than null.
        /// </summary>
        public decimal XchgRate { get; set; }

        /// <summary>
        /// This is a text id; nothing in these classes interprets it.
        /// </summary>
        public string CtrctId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class EntryDetails3
    {
        /// <summary>
        /// Batch information and transaction details are both optional, and a detail block may hold
        /// either, both or neither.
        /// </summary>
        public BatchInformation2 Btch { get; set; }

        [XmlElement("TxDtls")]
        public EntryTransaction4[] TxDtls { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class BatchInformation2
    {
        public string MsgId { get; set; }

        public string PmtInfId { get; set; }

        /// <summary>
        /// As with NbOfNtries, the count is text and needs parsing by the caller.
        /// </summary>
        public string NbOfTxs { get; set; }

        public ActiveOrHistoricCurrencyAndAmount TtlAmt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// This is false when the batch has no own direction. CdtDbtInd then holds the default
        /// CRDT, which is not a real value.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class EntryTransaction4
    {
        public TransactionReferences3 Refs { get; set; }

        /// <summary>
        /// This is the amount of this one transaction in its own currency. The entry Amt above may
        /// total several transactions.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// Only when this is true does the transaction's own direction apply. Otherwise CdtDbtInd
        /// reads as CRDT by default.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }

        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        /// <summary>
        /// A transaction-level bank code may be given here, next to the one on the entry.
        /// </summary>
        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        public Charges4 Chrgs { get; set; }

        public TransactionParties3 RltdPties { get; set; }

        public RemittanceInformation7 RmtInf { get; set; }

        public string AddtlTxInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class TransactionReferences3
    {
        /// <summary>
        /// All references are optional strings, and any one of them may be null independently of
        /// the others.
        /// </summary>
        public string MsgId { get; set; }

        public string AcctSvcrRef { get; set; }

        public string PmtInfId { get; set; }

        public string InstrId { get; set; }

        public string EndToEndId { get; set; }

        public string TxId { get; set; }

        public string MndtId { get; set; }

        public string ChqNb { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class Charges4
    {
        /// <summary>
        /// A total across all charge records, given apart from the records themselves.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount TtlChrgsAndTaxAmt { get; set; }

        /// <summary>
        /// Each Rcrd is a separate charge with its own amount and optional direction.
        /// </summary>
        [XmlElement("Rcrd")]
        public ChargesRecord2[] Rcrd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class ChargesRecord2
    {
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// When this is false, the direction of the charge was not in the file, and CdtDbtInd
        /// should not be read.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }

        public ChargeType3Choice Tp { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class ChargeType3Choice
    {
        /// <summary>
        /// Item is a string for a coded charge type (Cd) or a GenericIdentification3 for a
        /// proprietary one (Prtry). Callers tell them apart by runtime type.
        /// </summary>
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(GenericIdentification3))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class GenericIdentification3
    {
        public string Id { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class TransactionParties3
    {
        public PartyIdentification43 InitgPty { get; set; }

        /// <summary>
        /// Parties are optional one by one. Debtor and creditor may be present while the initiating
        /// and ultimate parties are null.
        /// </summary>
        public PartyIdentification43 Dbtr { get; set; }

        public PartyIdentification43 UltmtDbtr { get; set; }

        public PartyIdentification43 Cdtr { get; set; }

        public PartyIdentification43 UltmtCdtr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class PartyIdentification43
    {
        public string Nm { get; set; }

        /// <summary>
        /// Any of the postal address parts may be null or empty.
        /// </summary>
        public PostalAddress6 PstlAdr { get; set; }

        public string CtryOfRes { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class PostalAddress6
    {
        public string Dept { get; set; }

        public string SubDept { get; set; }

        public string StrtNm { get; set; }

        public string BldgNb { get; set; }

        public string PstCd { get; set; }

        public string TwnNm { get; set; }

        public string CtrySubDvsn { get; set; }

        public string Ctry { get; set; }

        /// <summary>
        /// Free address lines repeat with no wrapper, next to the structured fields above.
        /// </summary>
        [XmlElement("AdrLine")]
        public string[] AdrLine { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class RemittanceInformation7
    {
        /// <summary>
        /// Unstructured lines are read in file order as a string array. It is null when the
        /// remittance has none.
        /// </summary>
        [XmlElement("Ustrd")]
        public string[] Ustrd { get; set; }

        /// <summary>
        /// Structured blocks repeat, and each one carries its own creditor reference.
        /// </summary>
        [XmlElement("Strd")]
        public StructuredRemittanceInformation9[] Strd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class StructuredRemittanceInformation9
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }

        /// <summary>
        /// Extra remittance lines of one structured block, in file order.
        /// </summary>
        [XmlElement("AddtlRmtInf")]
        public string[] AddtlRmtInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class CreditorReferenceInformation2
    {
        public CreditorReferenceType2 Tp { get; set; }

        /// <summary>
        /// The reference text. Its kind is given separately in Tp.
        /// </summary>
        public string Ref { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class CreditorReferenceType2
    {
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }

        /// <summary>
        /// Issr names who issued the reference type. It does not name who issued the reference
        /// value.
        /// </summary>
        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class CreditorReferenceType1Choice
    {
        /// <summary>
        /// Item holds a DocumentType3Code for Cd or a string for Prtry. A Cd text outside the six
        /// enum members makes deserialization fail.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code))]
        [XmlElement("Prtry", typeof(string))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public enum DocumentType3Code
    {
        RADM,
        RPIN,
        FXDR,
        DISP,
        PUOR,
        SCOR,
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04", IncludeInSchema = false)]
    public enum DateAndDateTimeChoiceItemChoiceType
    {
        /// <summary>
        /// IncludeInSchema = false keeps this enum out of generated schemas. Its member names must
        /// match the element names Dt and DtTm exactly, because the serializer maps each name to
        /// its element.
        /// </summary>
        Dt,
        DtTm,
    }
}
