namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    [System.Xml.Serialization.XmlRootAttribute("Document", Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08", IsNullable = false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class Document
    {

        private BankToCustomerDebitCreditNotificationV08 bkToCstmrDbtCdtNtfctnField;

        /// <remarks/>
        public BankToCustomerDebitCreditNotificationV08 BkToCstmrDbtCdtNtfctn
        {
            get
            {
                return this.bkToCstmrDbtCdtNtfctnField;
            }
            set
            {
                this.bkToCstmrDbtCdtNtfctnField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class BankToCustomerDebitCreditNotificationV08
    {

        private GroupHeader81 grpHdrField;

        private AccountNotification17[] ntfctnField;

        private SupplementaryData1[] splmtryDataField;

        /// <remarks/>
        public GroupHeader81 GrpHdr
        {
            get
            {
                return this.grpHdrField;
            }
            set
            {
                this.grpHdrField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Ntfctn")]
        public AccountNotification17[] Ntfctn
        {
            get
            {
                return this.ntfctnField;
            }
            set
            {
                this.ntfctnField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("SplmtryData")]
        public SupplementaryData1[] SplmtryData
        {
            get
            {
                return this.splmtryDataField;
            }
            set
            {
                this.splmtryDataField = value;
            }
        }
    }
}
