// ISO 20022 camt.054.001.08 message classes for XmlSerializer, holding the elements the statement
// parser reads; other elements of a file are skipped on reading.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class AccountNotification17
    {
        /// <summary>
        /// The serializer fills this from the child element of the same name; like every
        /// reference-typed member in these classes, it stays null when that element is absent.
        /// </summary>
        public string Id { get; set; }

        public Iso8601DateTime CreDtTm { get; set; }

        public CashAccount39 Acct { get; set; }

        /// <summary>
        /// Stays null when the document has no transaction summary, so readers must null-check
        /// before reaching into TtlNtries.
        /// </summary>
        public TotalTransactions6 TxsSummry { get; set; }

        /// <summary>
        /// XmlElement on an array maps repeated Ntry elements that sit directly under the
        /// notification, with no wrapper element. When none are present, the array is left null
        /// rather than empty.
        /// </summary>
        [XmlElement("Ntry")]
        public ReportEntry10[] Ntry { get; set; }

        public string AddtlNtfctnInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CashAccount39
    {
        public AccountIdentification4Choice Id { get; set; }

        public string Ccy { get; set; }

        public string Nm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CashAccount38
    {
        /// <summary>
        /// Same members and types as CashAccount39. A change to one of the two classes is not
        /// carried over to the other.
        /// </summary>
        public AccountIdentification4Choice Id { get; set; }

        public string Ccy { get; set; }

        public string Nm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class SupplementaryData1
    {
        public string PlcAndNm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public enum ChargeBearerType1Code
    {
        /// <summary>
        /// The serializer matches element text to these member names exactly and case-sensitively.
        /// Text that matches no member makes deserialization of the whole document throw.
        /// </summary>
        DEBT,
        CRED,
        SHAR,
        SLEV,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class ProprietaryAgent4
    {
        /// <summary>
        /// Both members are optional on reading and stay null when their elements are missing.
        /// </summary>
        public string Tp { get; set; }

        public BranchAndFinancialInstitutionIdentification6 Agt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CardTransaction17
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CashDeposit1
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CorporateAction9
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class LocalInstrument2Choice
    {
        /// <summary>
        /// Both alternative elements map to string, so the runtime type of Item cannot tell them
        /// apart. XmlChoiceIdentifier makes the serializer record which element was read in
        /// ItemElementName.
        /// </summary>
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }

        /// <summary>
        /// XmlIgnore keeps this out of the XML itself. The serializer sets it while reading, and it
        /// must be set to match Item before writing, or the wrong element name is emitted.
        /// </summary>
        [XmlIgnore()]
        public LocalInstrument2ChoiceItemChoiceType ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class PaymentReturnReason5
    {
        /// <summary>
        /// Each repeated AddtlInf element becomes one array item, in document order. The array is
        /// null when there are none.
        /// </summary>
        [XmlElement("AddtlInf")]
        public string[] AddtlInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class Purpose2Choice
    {
        /// <summary>
        /// Same Cd/Prtry string choice as LocalInstrument2Choice. Read ItemElementName to learn
        /// which element supplied the text.
        /// </summary>
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }

        [XmlIgnore()]
        public Purpose2ChoiceItemChoiceType ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class RemittanceLocation7
    {
        /// <summary>
        /// Stays null when the element is absent.
        /// </summary>
        public string RmtId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class SecuritiesAccount19
    {
        public string Id { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class SecurityIdentification19
    {
        public string ISIN { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TaxInformation8
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TransactionDates3
    {
        public Iso8601DateTime AccptncDtTm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TransactionInterest4
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TransactionPrice4Choice
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TransactionQuantities3Choice
    {
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class GroupHeader81
    {
        /// <summary>
        /// Stays null when the element is absent; nothing here checks that it is present.
        /// </summary>
        public string MsgId { get; set; }

        public Iso8601DateTime CreDtTm { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class AccountIdentification4Choice
    {
        /// <summary>
        /// No choice identifier is needed here because the two elements map to different CLR types.
        /// A string means IBAN was read, and a GenericAccountIdentification1 means Othr was read,
        /// so callers test the runtime type.
        /// </summary>
        [XmlElement("IBAN", typeof(string))]
        [XmlElement("Othr", typeof(GenericAccountIdentification1))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class GenericAccountIdentification1
    {
        public string Id { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// Read from an attribute on the amount element, not from a child element.
        /// </summary>
        [XmlAttribute()]
        public string Ccy { get; set; }

        /// <summary>
        /// XmlText maps the element's own text, parsed as an XML decimal with a period separator.
        /// Text that is not a valid decimal makes deserialization throw.
        /// </summary>
        [XmlText()]
        public decimal Value { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public enum CreditDebitCode
    {
        /// <summary>
        /// CRDT is the first member and so the enum's default value. A non-nullable CreditDebitCode
        /// property whose element is absent, and which has no Specified flag, therefore reads as
        /// CRDT. Reordering these members would change that default.
        /// </summary>
        CRDT,
        DBIT,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class TotalTransactions6
    {
        public NumberAndSumOfTransactions4 TtlNtries { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class NumberAndSumOfTransactions4
    {
        /// <summary>
        /// Held as text, so a non-numeric count does not fail deserialization. Callers have to
        /// parse it themselves.
        /// </summary>
        public string NbOfNtries { get; set; }

        /// <summary>
        /// Being a decimal, this cannot be null and reads as 0 when absent. SumSpecified is what
        /// separates a real zero from a missing element.
        /// </summary>
        public decimal Sum { get; set; }

        /// <summary>
        /// The serializer sets this to true when Sum is present on reading, and writes Sum only
        /// when it is true. Example: no Sum element gives Sum 0 and SumSpecified false.
        /// </summary>
        [XmlIgnore()]
        public bool SumSpecified { get; set; }

        /// <summary>
        /// Null when the net total is not given.
        /// </summary>
        public AmountAndDirection35 TtlNetNtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class AmountAndDirection35
    {
        /// <summary>
        /// A missing Amt reads as 0, because no Specified flag accompanies it.
        /// </summary>
        public decimal Amt { get; set; }

        /// <summary>
        /// No Specified flag, so a missing indicator reads as CRDT.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class ReportEntry10
    {
        public string NtryRef { get; set; }

        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <summary>
        /// Without a Specified companion, an absent indicator is indistinguishable from an explicit
        /// CRDT.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// Reads as false when absent. Only RvslIndSpecified shows whether the element was actually
        /// present.
        /// </summary>
        public bool RvslInd { get; set; }

        [XmlIgnore()]
        public bool RvslIndSpecified { get; set; }

        /// <summary>
        /// Both choice branches are strings. Comparing Item alone does not show whether the value
        /// came from Cd or Prtry.
        /// </summary>
        public EntryStatus1Choice Sts { get; set; }

        /// <summary>
        /// The date choice object stays null when the element is absent, so consumers need a null
        /// check before reading Item.
        /// </summary>
        public DateAndDateTime2Choice BookgDt { get; set; }

        public DateAndDateTime2Choice ValDt { get; set; }

        public string AcctSvcrRef { get; set; }

        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        /// <summary>
        /// Null unless the entry refers to a separate message.
        /// </summary>
        public MessageIdentification2 AddtlInfInd { get; set; }

        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        public Charges6 Chrgs { get; set; }

        /// <summary>
        /// Repeated NtryDtls elements map straight into this array, which is null when the entry
        /// has none.
        /// </summary>
        [XmlElement("NtryDtls")]
        public EntryDetails9[] NtryDtls { get; set; }

        public string AddtlNtryInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class EntryStatus1Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }

        [XmlIgnore()]
        public EntryStatus1ChoiceItemChoiceType ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class DateAndDateTime2Choice
    {
        /// <summary>
        /// Item holds an IsoDate for Dt or an Iso8601DateTime for DtTm. ItemElementName records
        /// which was read, which tells the reader which type to cast Item to.
        /// </summary>
        [XmlElement("Dt", typeof(IsoDate))]
        [XmlElement("DtTm", typeof(Iso8601DateTime))]
        [XmlChoiceIdentifier("ItemElementName")]
        public object Item { get; set; }

        /// <summary>
        /// Set by the serializer on reading. It must agree with Item's runtime type before writing.
        /// </summary>
        [XmlIgnore()]
        public ItemChoiceType9 ItemElementName { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public enum ItemChoiceType9
    {
        /// <summary>
        /// These names must match the XmlElement names on DateAndDateTime2Choice.Item exactly,
        /// because the serializer pairs them by name. Renaming a member breaks that pairing.
        /// </summary>
        Dt,
        DtTm,
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class BankTransactionCodeStructure4
    {
        /// <summary>
        /// Either structure may be missing independently, so each needs its own null check.
        /// </summary>
        public BankTransactionCodeStructure5 Domn { get; set; }

        public ProprietaryBankTransactionCodeStructure1 Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class BankTransactionCodeStructure5
    {
        public string Cd { get; set; }

        /// <summary>
        /// Null when no family element is given, even if the domain element itself is present.
        /// </summary>
        public BankTransactionCodeStructure6 Fmly { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class BankTransactionCodeStructure6
    {
        public string Cd { get; set; }

        /// <summary>
        /// Stays null when absent.
        /// </summary>
        public string SubFmlyCd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class ProprietaryBankTransactionCodeStructure1
    {
        public string Cd { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class MessageIdentification2
    {
        public string MsgNmId { get; set; }

        public string MsgId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class EntryDetails9
    {
        /// <summary>
        /// Null when the detail carries no batch element.
        /// </summary>
        public BatchInformation2 Btch { get; set; }

        /// <summary>
        /// Null, not empty, when the detail has no TxDtls elements.
        /// </summary>
        [XmlElement("TxDtls")]
        public EntryTransaction10[] TxDtls { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class BatchInformation2
    {
        public string MsgId { get; set; }

        public string PmtInfId { get; set; }

        /// <summary>
        /// Kept as a string like NbOfNtries, so callers must parse it and cope with text that is
        /// not a number.
        /// </summary>
        public string NbOfTxs { get; set; }

        /// <summary>
        /// Null when no total amount is given for the batch.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount TtlAmt { get; set; }

        /// <summary>
        /// Paired with CdtDbtIndSpecified, so unlike ReportEntry10.CdtDbtInd a missing batch
        /// indicator can be told apart from CRDT.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }

        /// <summary>
        /// True only when the indicator element was present on reading, and it gates writing the
        /// indicator.
        /// </summary>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class PartyIdentification135
    {
        public string Nm { get; set; }

        /// <summary>
        /// Null when no postal address is given.
        /// </summary>
        public PostalAddress24 PstlAdr { get; set; }

        public string CtryOfRes { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class BranchAndFinancialInstitutionIdentification6
    {
        /// <summary>
        /// Stays null when absent.
        /// </summary>
        public FinancialInstitutionIdentification18 FinInstnId { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class FinancialInstitutionIdentification18
    {
        public string BICFI { get; set; }

        public string Nm { get; set; }

        /// <summary>
        /// Null when no postal address is given.
        /// </summary>
        public PostalAddress24 PstlAdr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class PostalAddress24
    {
        /// <summary>
        /// Every address part is optional and independent. Each stays null when its element is
        /// missing.
        /// </summary>
        public string Dept { get; set; }

        public string SubDept { get; set; }

        public string StrtNm { get; set; }

        public string BldgNb { get; set; }

        public string BldgNm { get; set; }

        public string Flr { get; set; }

        public string PstBx { get; set; }

        public string Room { get; set; }

        public string PstCd { get; set; }

        public string TwnNm { get; set; }

        public string TwnLctnNm { get; set; }

        public string DstrctNm { get; set; }

        public string CtrySubDvsn { get; set; }

        public string Ctry { get; set; }

        /// <summary>
        /// Free-form address lines, one array item per AdrLine element in document order, or null
        /// when there are none.
        /// </summary>
        [XmlElement("AdrLine")]
        public string[] AdrLine { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class RemittanceInformation16
    {
        /// <summary>
        /// Each Ustrd element becomes one item. Ustrd and Strd are each null when missing, and
        /// either may be present without the other.
        /// </summary>
        [XmlElement("Ustrd")]
        public string[] Ustrd { get; set; }

        /// <summary>
        /// Several structured blocks may occur, kept in document order.
        /// </summary>
        [XmlElement("Strd")]
        public StructuredRemittanceInformation16[] Strd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class StructuredRemittanceInformation16
    {
        /// <summary>
        /// Null when the structured block carries no creditor reference.
        /// </summary>
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }

        /// <summary>
        /// One item per AddtlRmtInf element, or null when there are none.
        /// </summary>
        [XmlElement("AddtlRmtInf")]
        public string[] AddtlRmtInf { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CreditorReferenceInformation2
    {
        public CreditorReferenceType2 Tp { get; set; }

        /// <summary>
        /// Stays null when absent.
        /// </summary>
        public string Ref { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CreditorReferenceType2
    {
        /// <summary>
        /// Null when the type is given only through Issr, or not at all.
        /// </summary>
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }

        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public partial class CreditorReferenceType1Choice
    {
        /// <summary>
        /// The two branches have different CLR types. A DocumentType3Code means Cd was read, and a
        /// string means Prtry was read. Cd text outside the enum's members makes deserialization
        /// throw.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code))]
        [XmlElement("Prtry", typeof(string))]
        public object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public enum DocumentType3Code
    {
        /// <summary>
        /// Only these six codes can be read into Cd. Any other code text fails the whole document.
        /// </summary>
        RADM,
        RPIN,
        FXDR,
        DISP,
        PUOR,
        SCOR,
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08", IncludeInSchema = false)]
    public enum LocalInstrument2ChoiceItemChoiceType
    {
        /// <summary>
        /// IncludeInSchema false keeps this enum out of generated schemas. Its member names must
        /// equal the element names on LocalInstrument2Choice.Item.
        /// </summary>
        Cd,
        Prtry,
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08", IncludeInSchema = false)]
    public enum Purpose2ChoiceItemChoiceType
    {
        /// <summary>
        /// Member names must match the Cd and Prtry element names on Purpose2Choice.Item.
        /// </summary>
        Cd,
        Prtry,
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08", IncludeInSchema = false)]
    public enum EntryStatus1ChoiceItemChoiceType
    {
        /// <summary>
        /// Member names must match the Cd and Prtry element names on EntryStatus1Choice.Item.
        /// </summary>
        Cd,
        Prtry,
    }
}
