using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

// xsd, содержит определение для поддержания XML-контента для VATDeclaration.xml (http://www.ech.ch/xmlns/eCH-0217/1)
namespace Nortavex.Business.Finance.VatDeclaration
{
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlRoot(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1", IsNullable = false)]
    [System.Xml.Serialization.XmlType(AnonymousType = true, Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
    public class VATDeclaration
    {

        private generalInformationType generalInformationField;

        private turnoverComputationType turnoverComputationField;

        private Object itemField;

        private decimal payableTaxField;

        private otherFlowsOfFundsType otherFlowsOfFundsField;

        public generalInformationType generalInformation
        {
            get
            {
                return this.generalInformationField;
            }
            set
            {
                this.generalInformationField = value;
            }
        }

        public turnoverComputationType turnoverComputation
        {
            get
            {
                return this.turnoverComputationField;
            }
            set
            {
                this.turnoverComputationField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("effectiveReportingMethod", typeof(effectiveReportingMethodType))]
        [System.Xml.Serialization.XmlElementAttribute("flatTaxRateMethod", typeof(flatTaxRateMethodType))]
        [System.Xml.Serialization.XmlElementAttribute("netTaxRateMethod", typeof(netTaxRateMethodType))]
        public Object Item
        {
            get
            {
                return this.itemField;
            }
            set
            {
                this.itemField = value;
            }
        }

        public decimal payableTax
        {
            get
            {
                return this.payableTaxField;
            }
            set
            {
                this.payableTaxField = value;
            }
        }

        public otherFlowsOfFundsType otherFlowsOfFunds
        {
            get
            {
                return this.otherFlowsOfFundsField;
            }
            set
            {
                this.otherFlowsOfFundsField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
    public class generalInformationType
    {

        private uidStructureType uidField;

        private string organisationNameField;

        private System.DateTime generationTimeField;

        private System.DateTime reportingPeriodFromField;

        private System.DateTime reportingPeriodTillField;

        private int typeOfSubmissionField;

        private int formOfReportingField;

        private string businessReferenceIdField;

        private sendingApplicationType sendingApplicationField;

        public uidStructureType uid
        {
            get
            {
                return this.uidField;
            }
            set
            {
                this.uidField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(DataType = "token")]
        public string organisationName
        {
            get
            {
                return this.organisationNameField;
            }
            set
            {
                this.organisationNameField = value;
            }
        }

        public System.DateTime generationTime
        {
            get
            {
                return this.generationTimeField;
            }
            set
            {
                this.generationTimeField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime reportingPeriodFrom
        {
            get
            {
                return this.reportingPeriodFromField;
            }
            set
            {
                this.reportingPeriodFromField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime reportingPeriodTill
        {
            get
            {
                return this.reportingPeriodTillField;
            }
            set
            {
                this.reportingPeriodTillField = value;
            }
        }

        public int typeOfSubmission
        {
            get
            {
                return this.typeOfSubmissionField;
            }
            set
            {
                this.typeOfSubmissionField = value;
            }
        }

        public int formOfReporting
        {
            get
            {
                return this.formOfReportingField;
            }
            set
            {
                this.formOfReportingField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(DataType = "token")]
        public string businessReferenceId
        {
            get
            {
                return this.businessReferenceIdField;
            }
            set
            {
                this.businessReferenceIdField = value;
            }
        }

        public sendingApplicationType sendingApplication
        {
            get
            {
                return this.sendingApplicationField;
            }
            set
            {
                this.sendingApplicationField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.ech.ch/xmlns/eCH-0097/3")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
    public class uidStructureType
    {

        private uidOrganisationIdCategorieType uidOrganisationIdCategorieField;

        private string uidOrganisationIdField;

        public uidOrganisationIdCategorieType uidOrganisationIdCategorie
        {
            get
            {
                return this.uidOrganisationIdCategorieField;
            }
            set
            {
                this.uidOrganisationIdCategorieField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(DataType = "nonNegativeInteger")]
        public string uidOrganisationId
        {
            get
            {
                return this.uidOrganisationIdField;
            }
            set
            {
                this.uidOrganisationIdField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
    public class otherFlowsOfFundsType
    {

        private string subsidiesField;

        private bool subsidiesFieldSpecified;

        private string donationsField;

        private bool donationsFieldSpecified;

        public string subsidies
        {
            get
            {
                return this.subsidiesField;
            }
            set
            {
                this.subsidiesField = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool subsidiesSpecified
        {
            get
            {
                return this.subsidiesFieldSpecified;
            }
            set
            {
                this.subsidiesFieldSpecified = value;
            }
        }

        public string donations
        {
            get
            {
                return this.donationsField;
            }
            set
            {
                this.donationsField = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool donationsSpecified
        {
            get
            {
                return this.donationsFieldSpecified;
            }
            set
            {
                this.donationsFieldSpecified = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
    public class activityTurnoverTaxRateType
    {

        private string activityField;

        private string taxRateField;

        private string turnoverField;

        [System.Xml.Serialization.XmlElementAttribute(DataType = "token")]
        public string activity
        {
            get
            {
                return this.activityField;
            }
            set
            {
                this.activityField = value;
            }
        }

        public string taxRate
        {
            get
            {
                return this.taxRateField;
            }
            set
            {
                this.taxRateField = value;
            }
        }

        public string turnover
        {
            get
            {
                return this.turnoverField;
            }
            set
            {
                this.turnoverField = value;
            }
        }
    }
}
