using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.CashManagement.Iso20022.V02.Camt054
{
    [GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.02")]
    [XmlRootAttribute("Document", Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.02", IsNullable = false)]
    public class Document
    {

        private BankToCustomerDebitCreditNotificationV02 bkToCstmrDbtCdtNtfctnField;

        public BankToCustomerDebitCreditNotificationV02 BkToCstmrDbtCdtNtfctn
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
}
