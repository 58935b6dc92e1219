using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class BranchData3
    {
        /// <remarks/>
        public string Id { get; set; }

        /// <remarks/>
        public string LEI { get; set; }

        /// <remarks/>
        public string Nm { get; set; }

        /// <remarks/>
        public PostalAddress24 PstlAdr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class TransactionAgents5
    {
        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 InstgAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 InstdAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 DbtrAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 CdtrAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 IntrmyAgt1 { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 IntrmyAgt2 { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 IntrmyAgt3 { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 RcvgAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 DlvrgAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 IssgAgt { get; set; }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 SttlmPlc { get; set; }

        /// <remarks/>
        [XmlElement("Prtry")]
        public ProprietaryAgent4[] Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class ProprietaryParty5
    {
        /// <remarks/>
        public string Tp { get; set; }

        /// <remarks/>
        public Party40Choice Pty { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class Party40Choice
    {
        /// <remarks/>
        [XmlElement("Agt", typeof(BranchAndFinancialInstitutionIdentification6))]
        [XmlElement("Pty", typeof(PartyIdentification135))]
        public Object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class TransactionParties6
    {
        /// <remarks/>
        public Party40Choice InitgPty { get; set; }

        /// <remarks/>
        public Party40Choice Dbtr { get; set; }

        /// <remarks/>
        public CashAccount38 DbtrAcct { get; set; }

        /// <remarks/>
        public Party40Choice UltmtDbtr { get; set; }

        /// <remarks/>
        public Party40Choice Cdtr { get; set; }

        /// <remarks/>
        public CashAccount38 CdtrAcct { get; set; }

        /// <remarks/>
        public Party40Choice UltmtCdtr { get; set; }

        /// <remarks/>
        public Party40Choice TradgPty { get; set; }

        /// <remarks/>
        [XmlElement("Prtry")]
        public ProprietaryParty5[] Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class ProprietaryReference1
    {
        /// <remarks/>
        public string Tp { get; set; }

        /// <remarks/>
        public string Ref { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class TransactionReferences6
    {
        /// <remarks/>
        public string MsgId { get; set; }

        /// <remarks/>
        public string AcctSvcrRef { get; set; }

        /// <remarks/>
        public string PmtInfId { get; set; }

        /// <remarks/>
        public string InstrId { get; set; }

        /// <remarks/>
        public string EndToEndId { get; set; }

        /// <remarks/>
        public string UETR { get; set; }

        /// <remarks/>
        public string TxId { get; set; }

        /// <remarks/>
        public string MndtId { get; set; }

        /// <remarks/>
        public string ChqNb { get; set; }

        /// <remarks/>
        public string ClrSysRef { get; set; }

        /// <remarks/>
        public string AcctOwnrTxId { get; set; }

        /// <remarks/>
        public string AcctSvcrTxId { get; set; }

        /// <remarks/>
        public string MktInfrstrctrTxId { get; set; }

        /// <remarks/>
        public string PrcgId { get; set; }

        /// <remarks/>
        [XmlElement("Prtry")]
        public ProprietaryReference1[] Prtry { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class EntryTransaction10
    {
        private bool cdtDbtIndFieldSpecified;

        /// <remarks/>
        public TransactionReferences6 Refs { get; set; }

        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <remarks/>
        public CreditDebitCode CdtDbtInd { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified
        {
            get
            {
                return cdtDbtIndFieldSpecified;
            }
            set
            {
                cdtDbtIndFieldSpecified = value;
            }
        }

        /// <remarks/>
        public AmountAndCurrencyExchange3 AmtDtls { get; set; }

        /// <remarks/>
        [XmlElement("Avlbty")]
        public CashAvailability1[] Avlbty { get; set; }

        /// <remarks/>
        public BankTransactionCodeStructure4 BkTxCd { get; set; }

        /// <remarks/>
        public Charges6 Chrgs { get; set; }

        /// <remarks/>
        public TransactionInterest4 Intrst { get; set; }

        /// <remarks/>
        public TransactionParties6 RltdPties { get; set; }

        /// <remarks/>
        public TransactionAgents5 RltdAgts { get; set; }

        /// <remarks/>
        public LocalInstrument2Choice LclInstrm { get; set; }

        /// <remarks/>
        public Purpose2Choice Purp { get; set; }

        /// <remarks/>
        [XmlElement("RltdRmtInf")]
        public RemittanceLocation7[] RltdRmtInf { get; set; }

        /// <remarks/>
        public RemittanceInformation16 RmtInf { get; set; }

        /// <remarks/>
        public TransactionDates3 RltdDts { get; set; }

        /// <remarks/>
        public TransactionPrice4Choice RltdPric { get; set; }

        /// <remarks/>
        [XmlElement("RltdQties")]
        public TransactionQuantities3Choice[] RltdQties { get; set; }

        /// <remarks/>
        public SecurityIdentification19 FinInstrmId { get; set; }

        /// <remarks/>
        public TaxInformation8 Tax { get; set; }

        /// <remarks/>
        public PaymentReturnReason5 RtrInf { get; set; }

        /// <remarks/>
        public CorporateAction9 CorpActn { get; set; }

        /// <remarks/>
        public SecuritiesAccount19 SfkpgAcct { get; set; }

        /// <remarks/>
        [XmlElement("CshDpst")]
        public CashDeposit1[] CshDpst { get; set; }

        /// <remarks/>
        public CardTransaction17 CardTx { get; set; }

        /// <remarks/>
        public string AddtlTxInf { get; set; }

        /// <remarks/>
        [XmlElement("SplmtryData")]
        public SupplementaryData1[] SplmtryData { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class AmountAndCurrencyExchange3
    {
        /// <remarks/>
        public AmountAndCurrencyExchangeDetails3 InstdAmt { get; set; }

        /// <remarks/>
        public AmountAndCurrencyExchangeDetails3 TxAmt { get; set; }

        /// <remarks/>
        public AmountAndCurrencyExchangeDetails3 CntrValAmt { get; set; }

        /// <remarks/>
        public AmountAndCurrencyExchangeDetails3 AnncdPstngAmt { get; set; }

        /// <remarks/>
        [XmlElement("PrtryAmt")]
        public AmountAndCurrencyExchangeDetails4[] PrtryAmt { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class AmountAndCurrencyExchangeDetails3
    {
        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <remarks/>
        public CurrencyExchange5 CcyXchg { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class CurrencyExchange5
    {
        private bool qtnDtFieldSpecified;

        /// <remarks/>
        public string SrcCcy { get; set; }

        /// <remarks/>
        public string TrgtCcy { get; set; }

        /// <remarks/>
        public string UnitCcy { get; set; }

        /// <remarks/>
        public decimal XchgRate { get; set; }

        /// <remarks/>
        public string CtrctId { get; set; }

        /// <remarks/>
        public Iso8601DateTime QtnDt { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool QtnDtSpecified
        {
            get
            {
                return qtnDtFieldSpecified;
            }
            set
            {
                qtnDtFieldSpecified = value;
            }
        }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class AmountAndCurrencyExchangeDetails4
    {
        /// <remarks/>
        public string Tp { get; set; }

        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <remarks/>
        public CurrencyExchange5 CcyXchg { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class CashAvailability1
    {
        /// <remarks/>
        public CashAvailabilityDate1Choice Dt { get; set; }

        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <remarks/>
        public CreditDebitCode CdtDbtInd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class CashAvailabilityDate1Choice
    {
        /// <remarks/>
        [XmlElement("ActlDt", typeof(IsoDate))]
        [XmlElement("NbOfDays", typeof(string))]
        public Object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class Charges6
    {
        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount TtlChrgsAndTaxAmt { get; set; }

        /// <remarks/>
        [XmlElement("Rcrd")]
        public ChargesRecord3[] Rcrd { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class ChargesRecord3
    {
        private bool cdtDbtIndFieldSpecified;
        private bool chrgInclIndFieldSpecified;
        private bool rateFieldSpecified;
        private bool brFieldSpecified;

        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }

        /// <remarks/>
        public CreditDebitCode CdtDbtInd { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool CdtDbtIndSpecified
        {
            get
            {
                return cdtDbtIndFieldSpecified;
            }
            set
            {
                cdtDbtIndFieldSpecified = value;
            }
        }

        /// <remarks/>
        public bool ChrgInclInd { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool ChrgInclIndSpecified
        {
            get
            {
                return chrgInclIndFieldSpecified;
            }
            set
            {
                chrgInclIndFieldSpecified = value;
            }
        }

        /// <remarks/>
        public ChargeType3Choice Tp { get; set; }

        /// <remarks/>
        public decimal Rate { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool RateSpecified
        {
            get
            {
                return rateFieldSpecified;
            }
            set
            {
                rateFieldSpecified = value;
            }
        }

        /// <remarks/>
        public ChargeBearerType1Code Br { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool BrSpecified
        {
            get
            {
                return brFieldSpecified;
            }
            set
            {
                brFieldSpecified = value;
            }
        }

        /// <remarks/>
        public BranchAndFinancialInstitutionIdentification6 Agt { get; set; }

        /// <remarks/>
        public TaxCharges2 Tax { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class ChargeType3Choice
    {
        /// <remarks/>
        [XmlElement("Cd", typeof(string))]
        [XmlElement("Prtry", typeof(GenericIdentification3))]
        public Object Item { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class GenericIdentification3
    {
        /// <remarks/>
        public string Id { get; set; }

        /// <remarks/>
        public string Issr { get; set; }
    }

    /// <remarks/>
    [Serializable()]
    [GeneratedCode("xsd", "4.8.3928.0")]
    [DebuggerStepThrough()]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    public class TaxCharges2
    {
        private bool rateFieldSpecified;

        /// <remarks/>
        public string Id { get; set; }

        /// <remarks/>
        public decimal Rate { get; set; }

        /// <remarks/>
        [XmlIgnore()]
        public bool RateSpecified
        {
            get
            {
                return rateFieldSpecified;
            }
            set
            {
                rateFieldSpecified = value;
            }
        }

        /// <remarks/>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }
    }
}
