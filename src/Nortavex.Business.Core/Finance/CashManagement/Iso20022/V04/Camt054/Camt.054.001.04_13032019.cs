namespace Nortavex.Business.Finance.CashManagement.Iso20022.V04.Camt054 {
    using System.Xml.Serialization;


    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.04", IsNullable=false)]
    public partial class Document {
        
        private BankToCustomerDebitCreditNotificationV04 bkToCstmrDbtCdtNtfctnField;

        /// <remarks/>
        public BankToCustomerDebitCreditNotificationV04 BkToCstmrDbtCdtNtfctn {
            get {
                return this.bkToCstmrDbtCdtNtfctnField;
            }
            set {
                this.bkToCstmrDbtCdtNtfctnField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.04")]
    public partial class BankToCustomerDebitCreditNotificationV04 {
        
        private GroupHeader58 grpHdrField;
        
        private AccountNotification7[] ntfctnField;

        private SupplementaryData1[] splmtryDataField;

        /// <remarks/>
        public GroupHeader58 GrpHdr {
            get {
                return this.grpHdrField;
            }
            set {
                this.grpHdrField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Ntfctn")]
        public AccountNotification7[] Ntfctn {
            get {
                return this.ntfctnField;
            }
            set {
                this.ntfctnField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("SplmtryData")]
        public SupplementaryData1[] SplmtryData {
            get {
                return this.splmtryDataField;
            }
            set {
                this.splmtryDataField = value;
            }
        }
    }
}
