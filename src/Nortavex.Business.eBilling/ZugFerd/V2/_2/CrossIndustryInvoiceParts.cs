// The parts of the ZUGFeRD 2.2 / Factur-X (CrossIndustryInvoice D16B) schema that the generator and the parser use and no file held, written
// from their callers as XmlSerializer classes: element names, order and namespaces as the schema
// has them.
namespace Nortavex.Business.eBilling.ZugFerd.V2._2
{
    using System;
    using System.Xml.Serialization;

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class TextType
    {
        /// <summary>
        /// The string becomes the element's text content directly, with no child element or
        /// attribute. The element's name comes from the property that holds the TextType, such as
        /// Name, LineOne or Content, so this one type serves every free-text field.
        /// </summary>
        [XmlText]
        public string Value { get; set; }
    }

    /// <summary>
    /// An amount; the value is kept as the text written, e.g. "100.00".
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class AmountType
    {
        /// <summary>
        /// Written as an unqualified attribute on the amount element, for example GrandTotalAmount
        /// with currencyID="EUR". A null value omits the attribute. It is a plain string and is not
        /// checked against CurrencyCodeContentType, so any text reads and writes unchanged.
        /// </summary>
        [XmlAttribute(DataType = "token")]
        public string currencyID { get; set; }

        /// <summary>
        /// Kept as a string, so the text passes through unchanged in both directions: no rounding,
        /// no culture formatting and no check that it is a number. A caller that needs arithmetic
        /// must parse it itself and handle text such as "" or "12,50".
        /// </summary>
        [XmlText]
        public string Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class QuantityType
    {
        /// <summary>
        /// An unqualified attribute on the quantity element that is omitted when null. Like
        /// currencyID it is free text, not an enum, so any unit code is accepted on reading.
        /// </summary>
        [XmlAttribute(DataType = "token")]
        public string unitCode { get; set; }

        /// <summary>
        /// Unlike AmountType, this value is parsed as a decimal. On reading, text that is not an
        /// XML decimal, such as one with a comma separator, makes the whole deserialization fail.
        /// On writing it uses invariant formatting with a point, whatever the thread culture.
        /// Because it is a value type it cannot be left out: an unset quantity writes "0".
        /// </summary>
        [XmlText]
        public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class PercentType
    {
        /// <summary>
        /// The same decimal rules as QuantityType.Value apply. A rate of 19 is written as "19", and
        /// an unset percent writes "0" rather than being omitted. Only a null PercentType leaves
        /// the element out.
        /// </summary>
        [XmlText]
        public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class IndicatorType
    {
        /// <summary>
        /// Writes a nested Indicator child element in this type's namespace, holding "true" or
        /// "false". Reading also accepts "1" and "0". An unset bool writes "false", so an
        /// IndicatorType that exists always states a value.
        /// </summary>
        [XmlElement("Indicator")]
        public bool Item { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class DateTimeType
    {
        /// <summary>
        /// The date is always wrapped in a nested DateTimeString element inside the outer element,
        /// such as IssueDateTime or DueDateDateTime. A null Item writes the outer element empty.
        /// </summary>
        [XmlElement("DateTimeString")]
        public DateTimeTypeDateTimeString Item { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
    public partial class DateTimeTypeDateTimeString
    {
        /// <summary>
        /// An unqualified attribute that tells a reader how to read Value. An example is "102", the
        /// code that the V1 parser accepts as eight digits of year, month and day. Nothing here
        /// checks it, so a mismatch between format and Value only shows up where the string is
        /// parsed.
        /// </summary>
        [XmlAttribute]
        public string format { get; set; }

        /// <summary>
        /// Kept as raw text with no DateTime conversion, so the serializer never applies a time
        /// zone or culture. Building the text to match format, and parsing it back, is left to the
        /// caller.
        /// </summary>
        [XmlText]
        public string Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class DocumentCodeType
    {
        /// <summary>
        /// Enum-typed text. On reading, a code not listed in DocumentCodeContentType makes the
        /// whole deserialization throw rather than producing an unknown value. On writing, the
        /// XmlEnum name is emitted, not the member name, so Item380 becomes "380".
        /// </summary>
        [XmlText]
        public DocumentCodeContentType Value { get; set; }
    }

    /// <summary>
    /// Document type codes (UNTDID 1001 as the schema lists them): 380 commercial invoice, 381 credit note, ...
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum DocumentCodeContentType
    {
        /// <summary>
        /// As the first member, this is the enum's default value: a DocumentCodeType whose Value is
        /// never set is written as "71", not left out. Any document type must therefore be set
        /// explicitly.
        /// </summary>
        [XmlEnum("71")]
        Item71,

        [XmlEnum("80")]
        Item80,

        [XmlEnum("81")]
        Item81,

        [XmlEnum("82")]
        Item82,

        [XmlEnum("83")]
        Item83,

        [XmlEnum("84")]
        Item84,

        [XmlEnum("102")]
        Item102,

        [XmlEnum("130")]
        Item130,

        [XmlEnum("202")]
        Item202,

        [XmlEnum("203")]
        Item203,

        [XmlEnum("204")]
        Item204,

        [XmlEnum("211")]
        Item211,

        [XmlEnum("218")]
        Item218,

        [XmlEnum("219")]
        Item219,

        [XmlEnum("261")]
        Item261,

        [XmlEnum("262")]
        Item262,

        [XmlEnum("295")]
        Item295,

        [XmlEnum("296")]
        Item296,

        [XmlEnum("308")]
        Item308,

        [XmlEnum("325")]
        Item325,

        [XmlEnum("326")]
        Item326,

        [XmlEnum("331")]
        Item331,

        [XmlEnum("380")]
        Item380,

        [XmlEnum("381")]
        Item381,

        [XmlEnum("382")]
        Item382,

        [XmlEnum("383")]
        Item383,

        [XmlEnum("384")]
        Item384,

        [XmlEnum("385")]
        Item385,

        [XmlEnum("386")]
        Item386,

        [XmlEnum("387")]
        Item387,

        [XmlEnum("388")]
        Item388,

        [XmlEnum("389")]
        Item389,

        [XmlEnum("390")]
        Item390,

        [XmlEnum("393")]
        Item393,

        [XmlEnum("394")]
        Item394,

        [XmlEnum("395")]
        Item395,

        [XmlEnum("396")]
        Item396,

        [XmlEnum("420")]
        Item420,

        [XmlEnum("456")]
        Item456,

        [XmlEnum("457")]
        Item457,

        [XmlEnum("458")]
        Item458,

        [XmlEnum("527")]
        Item527,

        [XmlEnum("532")]
        Item532,

        [XmlEnum("553")]
        Item553,

        [XmlEnum("575")]
        Item575,

        [XmlEnum("623")]
        Item623,

        [XmlEnum("633")]
        Item633,

        [XmlEnum("751")]
        Item751,

        [XmlEnum("780")]
        Item780,

        [XmlEnum("817")]
        Item817,

        [XmlEnum("870")]
        Item870,

        [XmlEnum("875")]
        Item875,

        [XmlEnum("876")]
        Item876,

        [XmlEnum("877")]
        Item877,

        [XmlEnum("935")]
        Item935,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class CountryIDType
    {
        /// <summary>
        /// These enum members carry no XmlEnum names, so the text is the member name itself,
        /// matched case-sensitively. "DE" reads, while "de" or a code missing from the list fails
        /// deserialization.
        /// </summary>
        [XmlText]
        public CountryIDContentType Value { get; set; }
    }

    /// <summary>
    /// ISO 3166-1 alpha-2 country codes.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum CountryIDContentType
    {
        /// <summary>
        /// As the first member, this is the default value: a CountryIDType whose Value is never set
        /// writes "AD".
        /// </summary>
        AD,

        AE,

        AF,

        AG,

        AI,

        AL,

        AM,

        AO,

        AQ,

        AR,

        AS,

        AT,

        AU,

        AW,

        AX,

        AZ,

        BA,

        BB,

        BD,

        BE,

        BF,

        BG,

        BH,

        BI,

        BJ,

        BL,

        BM,

        BN,

        BO,

        BQ,

        BR,

        BS,

        BT,

        BV,

        BW,

        BY,

        BZ,

        CA,

        CC,

        CD,

        CF,

        CG,

        CH,

        CI,

        CK,

        CL,

        CM,

        CN,

        CO,

        CR,

        CU,

        CV,

        CW,

        CX,

        CY,

        CZ,

        DE,

        DJ,

        DK,

        DM,

        DO,

        DZ,

        EC,

        EE,

        EG,

        EH,

        ER,

        ES,

        ET,

        FI,

        FJ,

        FK,

        FM,

        FO,

        FR,

        GA,

        GB,

        GD,

        GE,

        GF,

        GG,

        GH,

        GI,

        GL,

        GM,

        GN,

        GP,

        GQ,

        GR,

        GS,

        GT,

        GU,

        GW,

        GY,

        HK,

        HM,

        HN,

        HR,

        HT,

        HU,

        ID,

        IE,

        IL,

        IM,

        IN,

        IO,

        IQ,

        IR,

        IS,

        IT,

        JE,

        JM,

        JO,

        JP,

        KE,

        KG,

        KH,

        KI,

        KM,

        KN,

        KP,

        KR,

        KW,

        KY,

        KZ,

        LA,

        LB,

        LC,

        LI,

        LK,

        LR,

        LS,

        LT,

        LU,

        LV,

        LY,

        MA,

        MC,

        MD,

        ME,

        MF,

        MG,

        MH,

        MK,

        ML,

        MM,

        MN,

        MO,

        MP,

        MQ,

        MR,

        MS,

        MT,

        MU,

        MV,

        MW,

        MX,

        MY,

        MZ,

        NA,

        NC,

        NE,

        NF,

        NG,

        NI,

        NL,

        NO,

        NP,

        NR,

        NU,

        NZ,

        OM,

        PA,

        PE,

        PF,

        PG,

        PH,

        PK,

        PL,

        PM,

        PN,

        PR,

        PS,

        PT,

        PW,

        PY,

        QA,

        RE,

        RO,

        RS,

        RU,

        RW,

        SA,

        SB,

        SC,

        SD,

        SE,

        SG,

        SH,

        SI,

        SJ,

        SK,

        SL,

        SM,

        SN,

        SO,

        SR,

        SS,

        ST,

        SV,

        SX,

        SY,

        SZ,

        TC,

        TD,

        TF,

        TG,

        TH,

        TJ,

        TK,

        TL,

        TM,

        TN,

        TO,

        TR,

        TT,

        TV,

        TW,

        TZ,

        UA,

        UG,

        UM,

        US,

        UY,

        UZ,

        VA,

        VC,

        VE,

        VG,

        VI,

        VN,

        VU,

        WF,

        WS,

        YE,

        YT,

        ZA,

        ZM,

        ZW,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class CurrencyCodeType
    {
        /// <summary>
        /// The same enum rules as CountryIDType.Value apply: "EUR" reads and writes as EUR, while a
        /// lowercase or unlisted code fails the whole deserialization. This field is separate from
        /// the free-text currencyID attributes on amounts, so the two can hold different codes.
        /// </summary>
        [XmlText]
        public CurrencyCodeContentType Value { get; set; }
    }

    /// <summary>
    /// ISO 4217 currency codes.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum CurrencyCodeContentType
    {
        /// <summary>
        /// As the first member, this is the default value: an InvoiceCurrencyCode created without a
        /// Value is written as "AED", so the currency must always be set.
        /// </summary>
        AED,

        AFN,

        ALL,

        AMD,

        ANG,

        AOA,

        ARS,

        AUD,

        AWG,

        AZN,

        BAM,

        BBD,

        BDT,

        BGN,

        BHD,

        BIF,

        BMD,

        BND,

        BOB,

        BOV,

        BRL,

        BSD,

        BTN,

        BWP,

        BYN,

        BZD,

        CAD,

        CDF,

        CHE,

        CHF,

        CHW,

        CLF,

        CLP,

        CNY,

        COP,

        COU,

        CRC,

        CUC,

        CUP,

        CVE,

        CZK,

        DJF,

        DKK,

        DOP,

        DZD,

        EGP,

        ERN,

        ETB,

        EUR,

        FJD,

        FKP,

        GBP,

        GEL,

        GHS,

        GIP,

        GMD,

        GNF,

        GTQ,

        GYD,

        HKD,

        HNL,

        HRK,

        HTG,

        HUF,

        IDR,

        ILS,

        INR,

        IQD,

        IRR,

        ISK,

        JMD,

        JOD,

        JPY,

        KES,

        KGS,

        KHR,

        KMF,

        KPW,

        KRW,

        KWD,

        KYD,

        KZT,

        LAK,

        LBP,

        LKR,

        LRD,

        LSL,

        LYD,

        MAD,

        MDL,

        MGA,

        MKD,

        MMK,

        MNT,

        MOP,

        MRU,

        MUR,

        MVR,

        MWK,

        MXN,

        MXV,

        MYR,

        MZN,

        NAD,

        NGN,

        NIO,

        NOK,

        NPR,

        NZD,

        OMR,

        PAB,

        PEN,

        PGK,

        PHP,

        PKR,

        PLN,

        PYG,

        QAR,

        RON,

        RSD,

        RUB,

        RWF,

        SAR,

        SBD,

        SCR,

        SDG,

        SEK,

        SGD,

        SHP,

        SLE,

        SLL,

        SOS,

        SRD,

        SSP,

        STN,

        SVC,

        SYP,

        SZL,

        THB,

        TJS,

        TMT,

        TND,

        TOP,

        TRY,

        TTD,

        TWD,

        TZS,

        UAH,

        UGX,

        USD,

        USN,

        UYI,

        UYU,

        UYW,

        UZS,

        VED,

        VES,

        VND,

        VUV,

        WST,

        XAF,

        XAG,

        XAU,

        XBA,

        XBB,

        XBC,

        XBD,

        XCD,

        XDR,

        XOF,

        XPD,

        XPF,

        XPT,

        XSU,

        XTS,

        XUA,

        XXX,

        YER,

        ZAR,

        ZMW,

        ZWL,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class PaymentMeansCodeType
    {
        /// <summary>
        /// Numeric codes read and write through their XmlEnum names, so Item58 is written as "58".
        /// Text with a leading zero, such as "058", matches no member and fails deserialization.
        /// </summary>
        [XmlText]
        public PaymentMeansCodeContentType Value { get; set; }
    }

    /// <summary>
    /// Payment means codes (UNTDID 4461): 10 in cash, 30 credit transfer, 58 SEPA credit transfer, ...
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum PaymentMeansCodeContentType
    {
        /// <summary>
        /// As the first member, this is the default value: a PaymentMeansCodeType whose Value is
        /// never set writes "1".
        /// </summary>
        [XmlEnum("1")]
        Item1,

        [XmlEnum("2")]
        Item2,

        [XmlEnum("3")]
        Item3,

        [XmlEnum("4")]
        Item4,

        [XmlEnum("5")]
        Item5,

        [XmlEnum("6")]
        Item6,

        [XmlEnum("7")]
        Item7,

        [XmlEnum("8")]
        Item8,

        [XmlEnum("9")]
        Item9,

        [XmlEnum("10")]
        Item10,

        [XmlEnum("11")]
        Item11,

        [XmlEnum("12")]
        Item12,

        [XmlEnum("13")]
        Item13,

        [XmlEnum("14")]
        Item14,

        [XmlEnum("15")]
        Item15,

        [XmlEnum("16")]
        Item16,

        [XmlEnum("17")]
        Item17,

        [XmlEnum("18")]
        Item18,

        [XmlEnum("19")]
        Item19,

        [XmlEnum("20")]
        Item20,

        [XmlEnum("21")]
        Item21,

        [XmlEnum("22")]
        Item22,

        [XmlEnum("23")]
        Item23,

        [XmlEnum("24")]
        Item24,

        [XmlEnum("25")]
        Item25,

        [XmlEnum("26")]
        Item26,

        [XmlEnum("27")]
        Item27,

        [XmlEnum("28")]
        Item28,

        [XmlEnum("29")]
        Item29,

        [XmlEnum("30")]
        Item30,

        [XmlEnum("31")]
        Item31,

        [XmlEnum("32")]
        Item32,

        [XmlEnum("33")]
        Item33,

        [XmlEnum("34")]
        Item34,

        [XmlEnum("35")]
        Item35,

        [XmlEnum("36")]
        Item36,

        [XmlEnum("37")]
        Item37,

        [XmlEnum("38")]
        Item38,

        [XmlEnum("39")]
        Item39,

        [XmlEnum("40")]
        Item40,

        [XmlEnum("41")]
        Item41,

        [XmlEnum("42")]
        Item42,

        [XmlEnum("43")]
        Item43,

        [XmlEnum("44")]
        Item44,

        [XmlEnum("45")]
        Item45,

        [XmlEnum("46")]
        Item46,

        [XmlEnum("47")]
        Item47,

        [XmlEnum("48")]
        Item48,

        [XmlEnum("49")]
        Item49,

        [XmlEnum("50")]
        Item50,

        [XmlEnum("51")]
        Item51,

        [XmlEnum("52")]
        Item52,

        [XmlEnum("53")]
        Item53,

        [XmlEnum("54")]
        Item54,

        [XmlEnum("55")]
        Item55,

        [XmlEnum("56")]
        Item56,

        [XmlEnum("57")]
        Item57,

        [XmlEnum("58")]
        Item58,

        [XmlEnum("59")]
        Item59,

        [XmlEnum("60")]
        Item60,

        [XmlEnum("61")]
        Item61,

        [XmlEnum("62")]
        Item62,

        [XmlEnum("63")]
        Item63,

        [XmlEnum("64")]
        Item64,

        [XmlEnum("65")]
        Item65,

        [XmlEnum("66")]
        Item66,

        [XmlEnum("67")]
        Item67,

        [XmlEnum("68")]
        Item68,

        [XmlEnum("69")]
        Item69,

        [XmlEnum("70")]
        Item70,

        [XmlEnum("71")]
        Item71,

        [XmlEnum("72")]
        Item72,

        [XmlEnum("73")]
        Item73,

        [XmlEnum("74")]
        Item74,

        [XmlEnum("75")]
        Item75,

        [XmlEnum("76")]
        Item76,

        [XmlEnum("77")]
        Item77,

        [XmlEnum("78")]
        Item78,

        [XmlEnum("79")]
        Item79,

        [XmlEnum("80")]
        Item80,

        [XmlEnum("81")]
        Item81,

        [XmlEnum("82")]
        Item82,

        [XmlEnum("83")]
        Item83,

        [XmlEnum("84")]
        Item84,

        [XmlEnum("85")]
        Item85,

        [XmlEnum("86")]
        Item86,

        [XmlEnum("87")]
        Item87,

        [XmlEnum("88")]
        Item88,

        [XmlEnum("89")]
        Item89,

        [XmlEnum("90")]
        Item90,

        [XmlEnum("91")]
        Item91,

        [XmlEnum("92")]
        Item92,

        [XmlEnum("93")]
        Item93,

        [XmlEnum("94")]
        Item94,

        [XmlEnum("95")]
        Item95,

        [XmlEnum("96")]
        Item96,

        [XmlEnum("97")]
        Item97,

        /// <summary>
        /// This member has no XmlEnum attribute, so its text is the member name, "ZZZ".
        /// </summary>
        ZZZ,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class TaxTypeCodeType
    {
        /// <summary>
        /// A null TaxTypeCodeType omits the TypeCode element. Once the object exists, the element
        /// is always written with the only enum value.
        /// </summary>
        [XmlText]
        public TaxTypeCodeContentType Value { get; set; }
    }

    /// <summary>
    /// Duty or tax type codes (UNTDID 5153); the invoice taxes are VAT.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum TaxTypeCodeContentType
    {
        /// <summary>
        /// As the sole member, VAT is both the default and the only text accepted on reading. Any
        /// other tax type code in an input document makes deserialization throw.
        /// </summary>
        VAT,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public partial class TaxCategoryCodeType
    {
        /// <summary>
        /// Letter codes are matched by member name and are case-sensitive. One-letter and
        /// two-letter codes are separate members, so "A" and "AE" never collide.
        /// </summary>
        [XmlText]
        public TaxCategoryCodeContentType Value { get; set; }
    }

    /// <summary>
    /// Tax categories (UNTDID 5305): S standard rate, Z zero rated, E exempt, AE reverse charge, ...
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:QualifiedDataType:100")]
    public enum TaxCategoryCodeContentType
    {
        /// <summary>
        /// As the first member, this is the default value: an unset TaxCategoryCodeType writes "A",
        /// so the category must be set explicitly on every tax entry.
        /// </summary>
        A,

        AA,

        AB,

        AC,

        AD,

        AE,

        B,

        C,

        D,

        E,

        F,

        G,

        H,

        I,

        J,

        K,

        L,

        M,

        O,

        S,

        Z,
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class NoteType
    {
        /// <summary>
        /// There is no XmlElement attribute, so the element is named Content and takes this type's
        /// namespace. A single TextType means one note holds at most one Content element, and a
        /// null Content omits it.
        /// </summary>
        public TextType Content { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class SpecifiedPeriodType
    {
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class DocumentLineDocumentType
    {
        /// <summary>
        /// The serializer writes members in the order they are declared, so LineID comes before
        /// IncludedNote. Reordering properties in any class here changes the element order in the
        /// XML produced.
        /// </summary>
        public IDType LineID { get; set; }

        /// <summary>
        /// XmlElement on an array flattens it: each note becomes a sibling IncludedNote element
        /// with no wrapper. A null or empty array writes none, and on reading each occurrence is
        /// appended in document order.
        /// </summary>
        [XmlElement("IncludedNote")]
        public NoteType[] IncludedNote { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeProductType
    {
        /// <summary>
        /// Flattened like IncludedNote, so each identifier becomes its own GlobalID element, in
        /// array order, ahead of SellerAssignedID.
        /// </summary>
        [XmlElement("GlobalID")]
        public IDType[] GlobalID { get; set; }

        /// <summary>
        /// A single element that is omitted when null. On reading, a document without it leaves
        /// this property null rather than throwing.
        /// </summary>
        public IDType SellerAssignedID { get; set; }

        public TextType Name { get; set; }

        /// <summary>
        /// Each referenced product becomes a repeated IncludedReferencedProduct element after Name.
        /// A null array writes none.
        /// </summary>
        [XmlElement("IncludedReferencedProduct")]
        public ReferencedProductType[] IncludedReferencedProduct { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeAllowanceChargeType
    {
        /// <summary>
        /// A null ChargeIndicator omits the element entirely, which differs from an IndicatorType
        /// that holds false. The indicator always precedes ActualAmount in the output.
        /// </summary>
        public IndicatorType ChargeIndicator { get; set; }

        /// <summary>
        /// The amount text is kept as written, with no sign handling or rounding.
        /// </summary>
        public AmountType ActualAmount { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradePriceType
    {
        /// <summary>
        /// A single element, so one TradePriceType carries exactly one ChargeAmount, or none when
        /// it is null.
        /// </summary>
        public AmountType ChargeAmount { get; set; }

        /// <summary>
        /// Omitted when null. When set, its Value is a decimal and is always written, with "0" if
        /// unset, while its unitCode stays free text.
        /// </summary>
        public QuantityType BasisQuantity { get; set; }

        /// <summary>
        /// Flattened repeated elements that come after ChargeAmount and BasisQuantity. Each entry
        /// keeps its own indicator and amount, and a null array writes none.
        /// </summary>
        [XmlElement("AppliedTradeAllowanceCharge")]
        public TradeAllowanceChargeType[] AppliedTradeAllowanceCharge { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class LineTradeAgreementType
    {
        /// <summary>
        /// Declared before NetPriceProductTradePrice, so the gross price is always written first.
        /// Either price is omitted when null.
        /// </summary>
        public TradePriceType GrossPriceProductTradePrice { get; set; }

        public TradePriceType NetPriceProductTradePrice { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class LineTradeDeliveryType
    {
        /// <summary>
        /// The only member of this type, so a LineTradeDeliveryType with a null BilledQuantity
        /// writes an empty element.
        /// </summary>
        public QuantityType BilledQuantity { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeTaxType
    {
        /// <summary>
        /// The members of TradeTaxType are written in this order: CalculatedAmount, TypeCode,
        /// BasisAmount, CategoryCode, RateApplicablePercent. Each one is omitted when null.
        /// </summary>
        public AmountType CalculatedAmount { get; set; }

        public TaxTypeCodeType TypeCode { get; set; }

        public AmountType BasisAmount { get; set; }

        public TaxCategoryCodeType CategoryCode { get; set; }

        /// <summary>
        /// On reading, the element must be named RateApplicablePercent. An element with another
        /// name is not mapped here, and the property stays null.
        /// </summary>
        public PercentType RateApplicablePercent { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeSettlementLineMonetarySummationType
    {
        /// <summary>
        /// The amount for one line, as text. Unlike the header summation, it is a single element
        /// rather than an array.
        /// </summary>
        public AmountType LineTotalAmount { get; set; }

        public AmountType TotalAllowanceChargeAmount { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class LineTradeSettlementType
    {
        /// <summary>
        /// Flattened, so a line may carry several ApplicableTradeTax elements ahead of its
        /// summation. A null array writes none.
        /// </summary>
        [XmlElement("ApplicableTradeTax")]
        public TradeTaxType[] ApplicableTradeTax { get; set; }

        /// <summary>
        /// Written after every ApplicableTradeTax element, because it is declared after them.
        /// </summary>
        public TradeSettlementLineMonetarySummationType SpecifiedTradeSettlementLineMonetarySummation { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeAddressType
    {
        /// <summary>
        /// Address parts are written in this order: PostcodeCode, LineOne, LineTwo, CityName,
        /// CountryID. Any null part is omitted.
        /// </summary>
        public CodeType PostcodeCode { get; set; }

        public TextType LineOne { get; set; }

        public TextType LineTwo { get; set; }

        public TextType CityName { get; set; }

        /// <summary>
        /// Enum-typed, so an address read from XML fails as a whole if its country code is unlisted
        /// or lowercase.
        /// </summary>
        public CountryIDType CountryID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TaxRegistrationType
    {
        public IDType ID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradePartyType
    {
        /// <summary>
        /// The members are written in this order: repeated GlobalID elements, then Name, then
        /// PostalTradeAddress, then repeated SpecifiedTaxRegistration elements.
        /// </summary>
        [XmlElement("GlobalID")]
        public IDType[] GlobalID { get; set; }

        public TextType Name { get; set; }

        public TradeAddressType PostalTradeAddress { get; set; }

        /// <summary>
        /// Flattened: each registration becomes its own SpecifiedTaxRegistration element holding a
        /// single ID. A null array writes none.
        /// </summary>
        [XmlElement("SpecifiedTaxRegistration")]
        public TaxRegistrationType[] SpecifiedTaxRegistration { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class HeaderTradeAgreementType
    {
        /// <summary>
        /// The seller and the buyer share TradePartyType, so both have the same structure and are
        /// written seller first.
        /// </summary>
        public TradePartyType SellerTradeParty { get; set; }

        public TradePartyType BuyerTradeParty { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class HeaderTradeDeliveryType
    {
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class CreditorFinancialAccountType
    {
        /// <summary>
        /// The single account identifier wrapped in this type. A null IBANID leaves an empty
        /// PayeePartyCreditorFinancialAccount element when the account object itself exists.
        /// </summary>
        public IDType IBANID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class CreditorFinancialInstitutionType
    {
        /// <summary>
        /// Likewise holds only BICID, so an institution object with a null BICID writes an empty
        /// element.
        /// </summary>
        public IDType BICID { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeSettlementPaymentMeansType
    {
        /// <summary>
        /// TypeCode is written first, then the account, then the institution. Because the type is
        /// enum-backed, an unset TypeCode is still written, as "1".
        /// </summary>
        public PaymentMeansCodeType TypeCode { get; set; }

        public CreditorFinancialAccountType PayeePartyCreditorFinancialAccount { get; set; }

        public CreditorFinancialInstitutionType PayeeSpecifiedCreditorFinancialInstitution { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradePaymentTermsType
    {
        /// <summary>
        /// The only member. A null DueDateDateTime writes the payment terms element empty.
        /// </summary>
        public DateTimeType DueDateDateTime { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class TradeSettlementHeaderMonetarySummationType
    {
        /// <summary>
        /// LineTotalAmount and DuePayableAmount are single elements. The three totals between them
        /// are arrays, so each can repeat, with each entry carrying its own currencyID.
        /// </summary>
        public AmountType LineTotalAmount { get; set; }

        [XmlElement("TaxBasisTotalAmount")]
        public AmountType[] TaxBasisTotalAmount { get; set; }

        [XmlElement("TaxTotalAmount")]
        public AmountType[] TaxTotalAmount { get; set; }

        /// <summary>
        /// Flattened GrandTotalAmount elements in array order. A reader that takes only the first
        /// entry ignores the rest.
        /// </summary>
        [XmlElement("GrandTotalAmount")]
        public AmountType[] GrandTotalAmount { get; set; }

        public AmountType DuePayableAmount { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public partial class HeaderTradeSettlementType
    {
        /// <summary>
        /// Written first in the settlement, before the payment means, taxes, terms and summation,
        /// matching the declaration order below.
        /// </summary>
        public CurrencyCodeType InvoiceCurrencyCode { get; set; }

        [XmlElement("SpecifiedTradeSettlementPaymentMeans")]
        public TradeSettlementPaymentMeansType[] SpecifiedTradeSettlementPaymentMeans { get; set; }

        [XmlElement("ApplicableTradeTax")]
        public TradeTaxType[] ApplicableTradeTax { get; set; }

        /// <summary>
        /// Flattened, so several payment terms may appear, each with at most one due date.
        /// </summary>
        [XmlElement("SpecifiedTradePaymentTerms")]
        public TradePaymentTermsType[] SpecifiedTradePaymentTerms { get; set; }

        /// <summary>
        /// Declared last, so the monetary summation is always the final child of the settlement
        /// element.
        /// </summary>
        public TradeSettlementHeaderMonetarySummationType SpecifiedTradeSettlementHeaderMonetarySummation { get; set; }
    }
}
