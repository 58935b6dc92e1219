// ISO 20022 camt.053.001.02 message classes for XmlSerializer, holding the elements the statement
// parser reads; other elements of a file are skipped on reading.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V02.Camt053
{
    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    [XmlRoot("Document", Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IsNullable = false)]
    public partial class Document
    {
        /// <summary>
        /// XmlRoot makes a Document element in the camt.053.001.02 namespace the only accepted top
        /// element. A file with another root name or namespace makes XmlSerializer.Deserialize
        /// throw instead of returning an object. The whole statement payload hangs off this one
        /// property, which stays null if its element is missing.
        /// </summary>
        public BankToCustomerStatementV02 BkToCstmrStmt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BankToCustomerStatementV02
    {
        /// <summary>
        /// XmlSerializer writes elements in declaration order, so moving properties in any class
        /// here changes the order of the output. GrpHdr is written before the statements.
        /// </summary>
        public GroupHeader42 GrpHdr { get; set; }

        /// <summary>
        /// XmlElement on an array makes each Stmt a direct, repeated child with no wrapper element.
        /// Two Stmt elements give an array of length 2. None leaves the property null rather than
        /// empty, so callers must check for null before iterating.
        /// </summary>
        [XmlElement("Stmt")]
        public AccountStatement2[] Stmt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class AccountStatement2
    {
        public string Id { get; set; }

        /// <summary>
        /// A DateTime with no Specified flag, so a missing element leaves DateTime.MinValue rather
        /// than marking the value as absent.
        /// </summary>
        public DateTime CreDtTm { get; set; }

        /// <summary>
        /// Its Id is a choice type whose Item must be type-tested, unlike the plain string Id of
        /// the statement itself.
        /// </summary>
        public CashAccount20 Acct { get; set; }

        /// <summary>
        /// Balances repeat as sibling Bal elements and keep document order. Which balance an item
        /// is can only be told from its Tp, not from its position.
        /// </summary>
        [XmlElement("Bal")]
        public CashBalance3[] Bal { get; set; }

        public TotalTransactions2 TxsSummry { get; set; }

        /// <summary>
        /// Same array rule as Stmt: null, not empty, when the statement has no Ntry.
        /// </summary>
        [XmlElement("Ntry")]
        public ReportEntry2[] Ntry { get; set; }

        public string AddtlStmtInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CashBalance3
    {
        public BalanceType12 Tp { get; set; }

        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <summary>
        /// No Specified flag here, so a balance without CdtDbtInd reads as CRDT, the enum's zero
        /// member. That cannot be told apart from an explicit credit.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// Null when absent. Otherwise it holds a date or a date-time, with ItemElementName telling
        /// which.
        /// </summary>
        public DateAndDateTimeChoice Dt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BalanceType12
    {
        public BalanceType5Choice CdOrPrtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BalanceType5Choice
    {
        /// <summary>
        /// Two XmlElement attributes on one object property form a choice. The element name read
        /// decides the runtime type: &lt;Cd&gt;OPBD&lt;/Cd&gt; yields a BalanceType12Code and
        /// &lt;Prtry&gt; yields a string. On writing, the runtime type picks the element name, and
        /// an Item of any other type makes serialization fail.
        /// </summary>
        [XmlElement("Cd", typeof(BalanceType12Code))]
        [XmlElement("Prtry", typeof(string))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public enum BalanceType12Code
    {
        /// <summary>
        /// Element text must match a member name exactly, case included. Any other text, such as a
        /// lowercase code, makes the whole deserialization throw instead of being skipped.
        /// </summary>
        XPCD,
        OPAV,
        ITAV,
        CLAV,
        FWAV,
        CLBD,
        ITBD,
        OPBD,
        PRCD,
        INFO,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class GroupHeader42
    {
        public string MsgId { get; set; }

        /// <summary>
        /// Missing text leaves DateTime.MinValue, as with the statement's CreDtTm.
        /// </summary>
        public DateTime CreDtTm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CashAccount20
    {
        public AccountIdentification4Choice Id { get; set; }

        /// <summary>
        /// Here Ccy is a child element, unlike the Ccy attribute on amounts.
        /// </summary>
        public string Ccy { get; set; }

        public string Nm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class AccountIdentification4Choice
    {
        /// <summary>
        /// Choice between IBAN, read as a string, and Othr, read as a
        /// GenericAccountIdentification1. Code reading the account number must test Item for both
        /// types, and gets null when neither element is present.
        /// </summary>
        [XmlElement("IBAN", typeof(string))]
        [XmlElement("Othr", typeof(GenericAccountIdentification1))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class GenericAccountIdentification1
    {
        public string Id { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// Ccy comes from the amount element's attribute and Value from its text. &lt;Amt
        /// Ccy="EUR"&gt;12.50&lt;/Amt&gt; gives Ccy "EUR" and Value 12.50m.
        /// </summary>
        [XmlAttribute()]
        public string Ccy { get; set; }

        /// <summary>
        /// The text is parsed as an xsd:decimal with a dot separator, independent of the current
        /// culture. This type holds no direction; that comes from the CdtDbtInd next to it in the
        /// enclosing element.
        /// </summary>
        [XmlText()]
        public decimal Value { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public enum CreditDebitCode
    {
        /// <summary>
        /// CRDT is member 0. Every CdtDbtInd without a Specified flag takes this value when its
        /// element is missing.
        /// </summary>
        CRDT,
        DBIT,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class TotalTransactions2
    {
        /// <summary>
        /// Null when the summary has no TtlNtries.
        /// </summary>
        public NumberAndSumOfTransactions2 TtlNtries { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class NumberAndSumOfTransactions2
    {
        /// <summary>
        /// Kept as a string, so text such as "007" stays as written. It must be parsed before it
        /// can be compared with the number of Ntry items.
        /// </summary>
        public string NbOfNtries { get; set; }

        public decimal Sum { get; set; }

        /// <summary>
        /// On reading, XmlSerializer sets SumSpecified to true when a Sum element is present. On
        /// writing, Sum is emitted only while the flag is true. With the flag false, a Sum of 0
        /// means absent, not zero.
        /// </summary>
        [XmlIgnore()]
        public bool SumSpecified { get; set; }

        public decimal TtlNetNtryAmt { get; set; }

        [XmlIgnore()]
        public bool TtlNetNtryAmtSpecified { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// Unlike the balance's CdtDbtInd, this one has a Specified flag, so a missing direction
        /// can be told apart from CRDT.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class ReportEntry2
    {
        public string NtryRef { get; set; }

        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <summary>
        /// No Specified flag, so an entry missing CdtDbtInd silently reads as CRDT.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }

        public bool RvslInd { get; set; }

        /// <summary>
        /// RvslInd is false both when its element is missing and when it says false. Only this flag
        /// separates the two cases.
        /// </summary>
        [XmlIgnore()]
        public bool RvslIndSpecified { get; set; }

        /// <summary>
        /// A missing Sts reads as BOOK, the zero member. Text outside the three codes fails the
        /// read.
        /// </summary>
        public EntryStatus2Code Sts { get; set; }

        /// <summary>
        /// BookgDt and ValDt are reference types and are null when their elements are absent.
        /// </summary>
        public DateAndDateTimeChoice BookgDt { get; set; }

        public DateAndDateTimeChoice ValDt { get; set; }

        public string AcctSvcrRef { get; set; }

        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        public MessageIdentification2 AddtlInfInd { get; set; }

        /// <summary>
        /// Amount details for the whole entry. The same type appears again on each transaction in
        /// EntryTransaction2, and the two can differ.
        /// </summary>
        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        /// <summary>
        /// Each NtryDtls can hold a batch and several TxDtls, so one entry may map to many
        /// transactions. The array is null when there are no details.
        /// </summary>
        [XmlElement("NtryDtls")]
        public EntryDetails1[] NtryDtls { get; set; }

        public string AddtlNtryInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public enum EntryStatus2Code
    {
        /// <summary>
        /// Separate from BalanceType12Code even though both contain INFO. A value of one enum
        /// cannot be compared with the other directly.
        /// </summary>
        BOOK,
        PDNG,
        INFO,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class DateAndDateTimeChoice
    {
        /// <summary>
        /// Both choice elements map to DateTime, so the type alone cannot tell them apart.
        /// XmlChoiceIdentifier names ItemElementName as the tag instead. Dt is read as an xsd:date,
        /// keeping only the day with the time at midnight, while DtTm keeps the time.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date")]
        [XmlElement("DtTm", typeof(DateTime))]
        [XmlChoiceIdentifier("ItemElementName")]
        public DateTime Item { get; set; }

        /// <summary>
        /// Set by the serializer on reading. Before writing, it must be set to match, because for
        /// the same DateTime its value alone picks between Dt and DtTm.
        /// </summary>
        [XmlIgnore()]
        public DateAndDateTimeChoiceItemChoiceType ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BankTransactionCodeStructure4
    {
        /// <summary>
        /// Domn and Prtry are independent: either, both or neither may be null.
        /// </summary>
        public BankTransactionCodeStructure5 Domn { get; set; }

        public ProprietaryBankTransactionCodeStructure1 Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BankTransactionCodeStructure5
    {
        public string Cd { get; set; }

        /// <summary>
        /// The family code and sub-family code sit one level below the domain Cd.
        /// </summary>
        public BankTransactionCodeStructure6 Fmly { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BankTransactionCodeStructure6
    {
        public string Cd { get; set; }

        public string SubFmlyCd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class ProprietaryBankTransactionCodeStructure1
    {
        public string Cd { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class MessageIdentification2
    {
        public string MsgNmId { get; set; }

        public string MsgId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class AmountAndCurrencyExchange3
    {
        /// <summary>
        /// Each of the four amounts is null when its element is missing, so callers must check each
        /// one separately.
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
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class AmountAndCurrencyExchangeDetails3
    {
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        public CurrencyExchange5 CcyXchg { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CurrencyExchange5
    {
        public string SrcCcy { get; set; }

        public string TrgtCcy { get; set; }

        public string UnitCcy { get; set; }

        /// <summary>
        /// No Specified flag, so an exchange block without XchgRate reads as 0. A missing rate
        /// cannot be told from a zero one.
        /// </summary>
        public decimal XchgRate { get; set; }

        public string CtrctId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class EntryDetails1
    {
        public BatchInformation2 Btch { get; set; }

        /// <summary>
        /// Transactions repeat directly under the entry detail. The array is null when there are
        /// none, even if Btch is set.
        /// </summary>
        [XmlElement("TxDtls")]
        public EntryTransaction2[] TxDtls { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class BatchInformation2
    {
        public string MsgId { get; set; }

        public string PmtInfId { get; set; }

        /// <summary>
        /// Kept as a string, like NbOfNtries.
        /// </summary>
        public string NbOfTxs { get; set; }

        public ActiveOrHistoricCurrencyAndAmount TtlAmt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// Same Specified rule as elsewhere: the batch direction counts only while this flag is
        /// true.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class EntryTransaction2
    {
        /// <summary>
        /// Null when absent. Each reference inside is a plain string, null when its own element is
        /// missing.
        /// </summary>
        public TransactionReferences2 Refs { get; set; }

        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        /// <summary>
        /// Charges repeat as Chrgs siblings; null when none.
        /// </summary>
        [XmlElement("Chrgs")]
        public ChargesInformation6[] Chrgs { get; set; }

        public TransactionParty2 RltdPties { get; set; }

        public RemittanceInformation5 RmtInf { get; set; }

        public string AddtlTxInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class TransactionReferences2
    {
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
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class ChargesInformation6
    {
        /// <summary>
        /// Total and single charge amounts are separate elements, and either may be null.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount TtlChrgsAndTaxAmt { get; set; }

        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        public CreditDebitCode CdtDbtInd { get; set; }

        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }

        public ChargeType2Choice Tp { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class ChargeType2Choice
    {
        /// <summary>
        /// Choice: Cd gives a ChargeType1Code and Prtry gives a GenericIdentification3. Item must
        /// be type-tested like the other choices.
        /// </summary>
        [XmlElement("Cd", typeof(ChargeType1Code))]
        [XmlElement("Prtry", typeof(GenericIdentification3))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public enum ChargeType1Code
    {
        /// <summary>
        /// Only these two codes are accepted. Any other Cd text fails the whole read.
        /// </summary>
        BRKF,
        COMM,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class GenericIdentification3
    {
        public string Id { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class TransactionParty2
    {
        /// <summary>
        /// Each party role is its own PartyIdentification32 and is null when its element is absent.
        /// </summary>
        public PartyIdentification32 InitgPty { get; set; }

        public PartyIdentification32 Dbtr { get; set; }

        public PartyIdentification32 UltmtDbtr { get; set; }

        public PartyIdentification32 Cdtr { get; set; }

        public PartyIdentification32 UltmtCdtr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class PartyIdentification32
    {
        public string Nm { get; set; }

        public PostalAddress6 PstlAdr { get; set; }

        public string CtryOfRes { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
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
        /// Address lines repeat without a wrapper; null when none.
        /// </summary>
        [XmlElement("AdrLine")]
        public string[] AdrLine { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class RemittanceInformation5
    {
        /// <summary>
        /// Unstructured lines stay separate array items in document order, and the array is null
        /// when there are none. Structured blocks below may appear alongside them.
        /// </summary>
        [XmlElement("Ustrd")]
        public string[] Ustrd { get; set; }

        [XmlElement("Strd")]
        public StructuredRemittanceInformation7[] Strd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class StructuredRemittanceInformation7
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }

        [XmlElement("AddtlRmtInf")]
        public string[] AddtlRmtInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CreditorReferenceInformation2
    {
        public CreditorReferenceType2 Tp { get; set; }

        public string Ref { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CreditorReferenceType2
    {
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
    public partial class CreditorReferenceType1Choice
    {
        /// <summary>
        /// Choice: Cd gives a DocumentType3Code and Prtry gives a string.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code))]
        [XmlElement("Prtry", typeof(string))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")]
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
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema = false)]
    public enum DateAndDateTimeChoiceItemChoiceType
    {
        /// <summary>
        /// Member names must equal the element names given in the XmlElement attributes on
        /// DateAndDateTimeChoice.Item. IncludeInSchema false keeps this helper enum out of schemas
        /// generated from these classes.
        /// </summary>
        Dt,
        DtTm,
    }
}
