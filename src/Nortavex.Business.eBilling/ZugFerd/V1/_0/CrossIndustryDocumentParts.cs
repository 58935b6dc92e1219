// The parts of the ZUGFeRD 1.0 (CrossIndustryDocument) schema that the generator and the parser use and no file held, written
// from their callers as XmlSerializer classes: element names, order and namespaces as the schema
// has them.
namespace Nortavex.Business.eBilling.ZugFerd.V1._0
{
    using System;
    using System.Xml.Serialization;

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class TextType
    {
        /// <summary>
        /// XmlText makes Value the element's text content, so a TextType serializes as an element
        /// with text and no attributes.
        /// </summary>
        [XmlText]
        public string Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class AmountType
    {
        /// <summary>
        /// XmlSerializer uses the member name as the attribute name, so the lower-case spelling is
        /// what appears in the XML, as in ChargeAmount currencyID="EUR".
        /// </summary>
        [XmlAttribute(DataType = "token")]
        public string currencyID { get; set; }

        /// <summary>
        /// XmlSerializer writes decimals in culture-invariant form with a point as separator; the
        /// value is not nullable, so 0 is still written.
        /// </summary>
        [XmlText]
        public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class QuantityType
    {
        /// <summary>
        /// Same naming rule as currencyID: the attribute is written as unitCode, next to the
        /// quantity in the element's text.
        /// </summary>
        [XmlAttribute(DataType = "token")]
        public string unitCode { get; set; }

        [XmlText]
        public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class PercentType
    {
        /// <summary>
        /// Holds the bare number as text, with no attributes.
        /// </summary>
        [XmlText]
        public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class IndicatorType
    {
        /// <summary>
        /// Serialized as a child Indicator element holding "true" or "false", not as text of the
        /// parent.
        /// </summary>
        [XmlElement("Indicator")]
        public bool Item { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class DateTimeType
    {
        /// <summary>
        /// The date is nested in a DateTimeString child element, which carries the format
        /// attribute.
        /// </summary>
        [XmlElement("DateTimeString")]
        public DateTimeTypeDateTimeString Item { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public partial class DateTimeTypeDateTimeString
    {
        /// <summary>
        /// The format attribute and the text in Value are set separately; the serializer does not
        /// check that they agree.
        /// </summary>
        [XmlAttribute]
        public string format { get; set; }

        [XmlText]
        public string Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class DocumentContextParameterType
    {
        /// <summary>
        /// With no XmlElement attribute, the element name is the property name, and it is written
        /// in the namespace of the declaring type given by XmlType.
        /// </summary>
        public IDType ID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class NoteType
    {
        /// <summary>
        /// An array marked XmlElement is written as repeated Content elements directly under the
        /// parent, with no wrapper element; a null array writes nothing.
        /// </summary>
        [XmlElement("Content")]
        public TextType[] Content { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class ExchangedDocumentType
    {
        /// <summary>
        /// XmlSerializer writes members in declaration order, so ID, Name, TypeCode, IssueDateTime
        /// and IncludedNote must stay in this order to keep the element order.
        /// </summary>
        public IDType ID { get; set; }

        [XmlElement("Name")]
        public TextType[] Name { get; set; }

        public CodeType TypeCode { get; set; }

        public DateTimeType IssueDateTime { get; set; }

        [XmlElement("IncludedNote")]
        public NoteType[] IncludedNote { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradePartyType
    {
        /// <summary>
        /// Null members are left out of the output, so a party with no GlobalID writes only Name.
        /// </summary>
        [XmlElement("GlobalID")]
        public IDType[] GlobalID { get; set; }

        public TextType Name { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradePriceType
    {
        /// <summary>
        /// Repeated ChargeAmount elements, each with its own currencyID, followed by an optional
        /// BasisQuantity that states the quantity the amount refers to.
        /// </summary>
        [XmlElement("ChargeAmount")]
        public AmountType[] ChargeAmount { get; set; }

        public QuantityType BasisQuantity { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class SupplyChainTradeAgreementType
    {
        /// <summary>
        /// Seller comes before buyer, then the gross and net prices; this member order is the
        /// element order.
        /// </summary>
        public TradePartyType SellerTradeParty { get; set; }

        public TradePartyType BuyerTradeParty { get; set; }

        /// <summary>
        /// Gross and net prices are separate arrays of the same TradePriceType, each written as
        /// repeated elements without a wrapper.
        /// </summary>
        [XmlElement("GrossPriceProductTradePrice")]
        public TradePriceType[] GrossPriceProductTradePrice { get; set; }

        [XmlElement("NetPriceProductTradePrice")]
        public TradePriceType[] NetPriceProductTradePrice { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class SupplyChainTradeDeliveryType
    {
        /// <summary>
        /// The only delivery element used here; null leaves the whole element empty of children.
        /// </summary>
        public QuantityType BilledQuantity { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradeTaxType
    {
        /// <summary>
        /// The member order CalculatedAmount, TypeCode, BasisAmount, CategoryCode,
        /// ApplicablePercent fixes the element order within each tax entry.
        /// </summary>
        [XmlElement("CalculatedAmount")]
        public AmountType[] CalculatedAmount { get; set; }

        public CodeType TypeCode { get; set; }

        [XmlElement("BasisAmount")]
        public AmountType[] BasisAmount { get; set; }

        public CodeType CategoryCode { get; set; }

        public PercentType ApplicablePercent { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class CreditorFinancialAccountType
    {
        /// <summary>
        /// The creditor account is reduced to its IBANID element.
        /// </summary>
        public IDType IBANID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradeSettlementPaymentMeansType
    {
        /// <summary>
        /// TypeCode comes before the payee account inside each payment means entry.
        /// </summary>
        public CodeType TypeCode { get; set; }

        public CreditorFinancialAccountType PayeePartyCreditorFinancialAccount { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradePaymentTermsType
    {
        /// <summary>
        /// The due date is written with the same DateTimeString nesting as other dates.
        /// </summary>
        public DateTimeType DueDateDateTime { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradeSettlementMonetarySummationType
    {
        /// <summary>
        /// The four totals are written in this order, each as repeated elements so that several
        /// currencies can be given.
        /// </summary>
        [XmlElement("LineTotalAmount")]
        public AmountType[] LineTotalAmount { get; set; }

        [XmlElement("TaxBasisTotalAmount")]
        public AmountType[] TaxBasisTotalAmount { get; set; }

        [XmlElement("TaxTotalAmount")]
        public AmountType[] TaxTotalAmount { get; set; }

        [XmlElement("GrandTotalAmount")]
        public AmountType[] GrandTotalAmount { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class SupplyChainTradeSettlementType
    {
        /// <summary>
        /// Payment means, taxes and payment terms are arrays written without wrappers, ahead of the
        /// single monetary summation element.
        /// </summary>
        [XmlElement("SpecifiedTradeSettlementPaymentMeans")]
        public TradeSettlementPaymentMeansType[] SpecifiedTradeSettlementPaymentMeans { get; set; }

        [XmlElement("ApplicableTradeTax")]
        public TradeTaxType[] ApplicableTradeTax { get; set; }

        [XmlElement("SpecifiedTradePaymentTerms")]
        public TradePaymentTermsType[] SpecifiedTradePaymentTerms { get; set; }

        /// <summary>
        /// Written last inside the settlement block.
        /// </summary>
        public TradeSettlementMonetarySummationType SpecifiedTradeSettlementMonetarySummation { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class DocumentLineDocumentType
    {
        /// <summary>
        /// LineID comes before the line's notes.
        /// </summary>
        public IDType LineID { get; set; }

        [XmlElement("IncludedNote")]
        public NoteType[] IncludedNote { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class TradeProductType
    {
        /// <summary>
        /// GlobalID, SellerAssignedID, Name and IncludedReferencedProduct are written in this order
        /// when set.
        /// </summary>
        [XmlElement("GlobalID")]
        public IDType[] GlobalID { get; set; }

        public IDType SellerAssignedID { get; set; }

        [XmlElement("Name")]
        public TextType[] Name { get; set; }

        [XmlElement("IncludedReferencedProduct")]
        public ReferencedProductType[] IncludedReferencedProduct { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class SupplyChainTradeLineItemType
    {
        /// <summary>
        /// The line parts follow the order document line, agreement, delivery, settlement, product;
        /// any null part is omitted.
        /// </summary>
        public DocumentLineDocumentType AssociatedDocumentLineDocument { get; set; }

        public SupplyChainTradeAgreementType SpecifiedSupplyChainTradeAgreement { get; set; }

        public SupplyChainTradeDeliveryType SpecifiedSupplyChainTradeDelivery { get; set; }

        public SupplyChainTradeSettlementType SpecifiedSupplyChainTradeSettlement { get; set; }

        public TradeProductType SpecifiedTradeProduct { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public partial class SupplyChainTradeTransactionType
    {
        /// <summary>
        /// The header agreement is an array written as repeated elements, unlike the single
        /// settlement element that follows it.
        /// </summary>
        [XmlElement("ApplicableSupplyChainTradeAgreement")]
        public SupplyChainTradeAgreementType[] ApplicableSupplyChainTradeAgreement { get; set; }

        public SupplyChainTradeSettlementType ApplicableSupplyChainTradeSettlement { get; set; }

        /// <summary>
        /// Each line item is written as its own IncludedSupplyChainTradeLineItem element after the
        /// settlement.
        /// </summary>
        [XmlElement("IncludedSupplyChainTradeLineItem")]
        public SupplyChainTradeLineItemType[] IncludedSupplyChainTradeLineItem { get; set; }
    }
}
