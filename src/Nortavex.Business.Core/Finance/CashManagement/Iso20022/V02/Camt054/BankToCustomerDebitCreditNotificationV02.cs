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
    public class BankToCustomerDebitCreditNotificationV02
    {

        private GroupHeader42 grpHdrField;

        private AccountNotification2[] ntfctnField;

        public GroupHeader42 GrpHdr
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

        [XmlElementAttribute("Ntfctn")]
        public AccountNotification2[] Ntfctn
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
    }
}
