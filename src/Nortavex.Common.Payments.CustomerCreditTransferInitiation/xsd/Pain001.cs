/*
 * Maps a credit-transfer initiation onto nested classes. Document wraps one
 * CustomerCreditTransferInitiationV09, which holds a group header and a list of
 * payment-information blocks. Each block carries its debtor data and its own list of
 * credit-transfer transactions. Some elements are paired with an XmlIgnore'd Specified flag that
 * decides whether they are written. Schema choices are modelled as an Item property whose element
 * name comes either from a companion enum through XmlChoiceIdentifier or from the runtime type of
 * the value. Null references and null arrays produce no element, so only filled members appear in
 * the output.
 */
using System;
using System.Xml.Serialization;

// Classes of the ISO 20022 message pain.001.001.09 (CustomerCreditTransferInitiationV09) for
// XmlSerializer, holding only the elements the payment generator writes. Members are declared in
// the order of the schema's sequences, which is the order XmlSerializer writes them in. Amounts
// are kept as preformatted text so that each currency keeps its own number of decimals.
namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.xsd
{
    /// <summary>
    /// Every XmlType below and the root element take their namespace from this constant. All
    /// elements are therefore written in this one namespace, and a different message version has to
    /// change this value.
    /// </summary>
    internal static class Pain001
    {
        public const string Namespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";
    }

    /// <summary>
    /// The serialized root: XmlSerializer writes a Document element in the pain.001 namespace with
    /// one CstmrCdtTrfInitn child. If that property is null, the child is left out.
    /// </summary>
    [XmlType(Namespace = Pain001.Namespace)]
    [XmlRoot("Document", Namespace = Pain001.Namespace, IsNullable = false)]
    public class Document
    {
        public CustomerCreditTransferInitiationV09 CstmrCdtTrfInitn { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CustomerCreditTransferInitiationV09
    {
        public GroupHeader85 GrpHdr { get; set; }

        /// <summary>
        /// XmlElement on an array writes each entry as a sibling PmtInf element with no wrapper
        /// element. For example, two entries give two PmtInf elements after GrpHdr, and a null
        /// array writes none.
        /// </summary>
        [XmlElement("PmtInf")]
        public PaymentInstruction30[] PmtInf { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class GroupHeader85
    {
        public string MsgId { get; set; }

        /// <summary>
        /// As a value type without a Specified flag, this is always written. If it is never set, it
        /// carries default(DateTime).
        /// </summary>
        public DateTime CreDtTm { get; set; }

        public string NbOfTxs { get; set; }

        public string CtrlSum { get; set; }

        /// <summary>
        /// XmlSerializer's Specified convention applies here. While this is false, CtrlSum is left
        /// out even if it holds text, so both have to be set to write a control sum. The
        /// payment-level CtrlSum has no such flag and is left out only when null.
        /// </summary>
        [XmlIgnore]
        public bool CtrlSumSpecified { get; set; }

        public PartyIdentification135 InitgPty { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class PartyIdentification135
    {
        public string Nm { get; set; }

        public PostalAddress24 PstlAdr { get; set; }

        public Contact4 CtctDtls { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class PostalAddress24
    {
        public string StrtNm { get; set; }

        public string BldgNb { get; set; }

        public string PstCd { get; set; }

        public string TwnNm { get; set; }

        public string Ctry { get; set; }

        [XmlElement("AdrLine")]
        public string[] AdrLine { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class Contact4
    {
        [XmlElement("Othr")]
        public OtherContact1[] Othr { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class OtherContact1
    {
        public string ChanlTp { get; set; }

        public string Id { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class PaymentInstruction30
    {
        public string PmtInfId { get; set; }

        /// <summary>
        /// The enum has only TRF, which is also its default value. Because this member has no
        /// Specified flag, the element is always written as TRF.
        /// </summary>
        public PaymentMethod3Code PmtMtd { get; set; }

        public bool BtchBookg { get; set; }

        /// <summary>
        /// A bool always has a value, so this flag alone decides whether BtchBookg appears. That
        /// keeps an explicit false apart from leaving the element out.
        /// </summary>
        [XmlIgnore]
        public bool BtchBookgSpecified { get; set; }

        public string NbOfTxs { get; set; }

        public string CtrlSum { get; set; }

        public PaymentTypeInformation26 PmtTpInf { get; set; }

        public DateAndDateTime2Choice ReqdExctnDt { get; set; }

        public PartyIdentification135 Dbtr { get; set; }

        public CashAccount38 DbtrAcct { get; set; }

        public BranchAndFinancialInstitutionIdentification6 DbtrAgt { get; set; }

        public ChargeBearerType1Code ChrgBr { get; set; }

        /// <summary>
        /// When this is true and ChrgBr was never assigned, the enum's default DEBT is written.
        /// </summary>
        [XmlIgnore]
        public bool ChrgBrSpecified { get; set; }

        [XmlElement("CdtTrfTxInf")]
        public CreditTransferTransaction34[] CdtTrfTxInf { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public enum PaymentMethod3Code
    {
        TRF
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class PaymentTypeInformation26
    {
        /// <summary>
        /// Service level may repeat, so each array entry becomes its own SvcLvl element.
        /// </summary>
        [XmlElement("SvcLvl")]
        public ServiceLevel8Choice[] SvcLvl { get; set; }

        public LocalInstrument2Choice LclInstrm { get; set; }

        public CategoryPurpose1Choice CtgyPurp { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class ServiceLevel8Choice
    {
        /// <summary>
        /// Item holds the text, and ItemElementName picks the tag. For example, Item "SEPA" with
        /// ItemElementName Cd writes &lt;Cd&gt;SEPA&lt;/Cd&gt;, and the same Item with Prtry writes
        /// &lt;Prtry&gt;SEPA&lt;/Prtry&gt;. An unset selector is Cd, the enum's first value.
        /// </summary>
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType4 ItemElementName { get; set; }
    }

    /// <summary>
    /// IncludeInSchema = false keeps this selector out of any generated schema. The member names
    /// must match the element names listed on the Item property, because XmlChoiceIdentifier
    /// matches them by name.
    /// </summary>
    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType4
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class LocalInstrument2Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType5 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType5
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CategoryPurpose1Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType6 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType6
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class DateAndDateTime2Choice
    {
        /// <summary>
        /// Both choices are DateTime, so the element can't be told apart by type and needs the
        /// selector. Dt with DataType "date" writes only the date part, while DtTm writes the full
        /// date and time.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date")]
        [XmlElement("DtTm", typeof(DateTime))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public object Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType7 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType7
    {
        Dt,
        DtTm
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CashAccount38
    {
        public AccountIdentification4Choice Id { get; set; }

        public CashAccountType2Choice Tp { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class AccountIdentification4Choice
    {
        /// <summary>
        /// There is no selector here: the element is chosen from Item's runtime type. A string
        /// writes IBAN and a GenericAccountIdentification1 writes Othr. A value of any other type
        /// cannot be serialized.
        /// </summary>
        [XmlElement("IBAN", typeof(string))]
        [XmlElement("Othr", typeof(GenericAccountIdentification1))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class GenericAccountIdentification1
    {
        public string Id { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CashAccountType2Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType9 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType9
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class BranchAndFinancialInstitutionIdentification6
    {
        public FinancialInstitutionIdentification18 FinInstnId { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class FinancialInstitutionIdentification18
    {
        public string BICFI { get; set; }

        public ClearingSystemMemberIdentification2 ClrSysMmbId { get; set; }

        public string Nm { get; set; }

        public PostalAddress24 PstlAdr { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class ClearingSystemMemberIdentification2
    {
        public ClearingSystemIdentification2Choice ClrSysId { get; set; }

        public string MmbId { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class ClearingSystemIdentification2Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType2 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType2
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public enum ChargeBearerType1Code
    {
        DEBT,
        CRED,
        SHAR,
        SLEV
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CreditTransferTransaction34
    {
        public PaymentIdentification6 PmtId { get; set; }

        public PaymentTypeInformation26 PmtTpInf { get; set; }

        public AmountType4Choice Amt { get; set; }

        /// <summary>
        /// This has its own Specified flag, independent of the charge bearer on the enclosing
        /// payment information.
        /// </summary>
        public ChargeBearerType1Code ChrgBr { get; set; }

        [XmlIgnore]
        public bool ChrgBrSpecified { get; set; }

        public BranchAndFinancialInstitutionIdentification6 CdtrAgt { get; set; }

        public PartyIdentification135 Cdtr { get; set; }

        public CashAccount38 CdtrAcct { get; set; }

        public Purpose2Choice Purp { get; set; }

        public RemittanceInformation16 RmtInf { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class PaymentIdentification6
    {
        public string InstrId { get; set; }

        public string EndToEndId { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class AmountType4Choice
    {
        /// <summary>
        /// The only choice declared is InstdAmt, so Item must hold an
        /// ActiveOrHistoricCurrencyAndAmount.
        /// </summary>
        [XmlElement("InstdAmt", typeof(ActiveOrHistoricCurrencyAndAmount))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// Ccy becomes an attribute and Value becomes the element text. For example, Ccy "CHF" with
        /// Value "12.50" writes &lt;InstdAmt Ccy="CHF"&gt;12.50&lt;/InstdAmt&gt;.
        /// </summary>
        [XmlAttribute]
        public string Ccy { get; set; }

        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class Purpose2Choice
    {
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(string))]
        [XmlChoiceIdentifier(nameof(ItemElementName))]
        public string Item { get; set; }

        [XmlIgnore]
        public ItemChoiceType11 ItemElementName { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace, IncludeInSchema = false)]
    public enum ItemChoiceType11
    {
        Cd,
        Prtry
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class RemittanceInformation16
    {
        /// <summary>
        /// Unstructured lines and structured blocks are both repeatable. Each entry is written as
        /// its own Ustrd or Strd element, and all Ustrd entries come before any Strd entries.
        /// </summary>
        [XmlElement("Ustrd")]
        public string[] Ustrd { get; set; }

        [XmlElement("Strd")]
        public StructuredRemittanceInformation16[] Strd { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class StructuredRemittanceInformation16
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CreditorReferenceInformation2
    {
        public CreditorReferenceType2 Tp { get; set; }

        public string Ref { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CreditorReferenceType2
    {
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }

        public string Issr { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public class CreditorReferenceType1Choice
    {
        /// <summary>
        /// The element is picked by the runtime type of Item. A DocumentType3Code writes Cd (for
        /// example, &lt;Cd&gt;SCOR&lt;/Cd&gt;), and a string writes Prtry.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code))]
        [XmlElement("Prtry", typeof(string))]
        public object Item { get; set; }
    }

    [XmlType(Namespace = Pain001.Namespace)]
    public enum DocumentType3Code
    {
        SCOR
    }
}
