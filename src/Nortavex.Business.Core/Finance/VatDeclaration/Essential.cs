using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.VatDeclaration
{
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class flatTaxRateMethodType
    {
        private activityTurnoverTaxRateType[] suppliesPerTaxRateField;

        private turnoverTaxRateType[] acquisitionTaxField;

        private object itemField;

        private object item1Field;

        private object item2Field;

        [XmlElement("suppliesPerTaxRate")]
        public activityTurnoverTaxRateType[] suppliesPerTaxRate
        {
            get { return suppliesPerTaxRateField; }
            set { suppliesPerTaxRateField = value; }
        }

        [XmlElement("acquisitionTax")]
        public turnoverTaxRateType[] acquisitionTax
        {
            get { return acquisitionTaxField; }
            set { acquisitionTaxField = value; }
        }

        [XmlElement("compensationExport", typeof(decimal))]
        [XmlElement("compilationCompensationExport", typeof(compilationCompensationExportType))]
        public object Item
        {
            get { return itemField; }
            set { itemField = value; }
        }

        [XmlElement("compilationDeemedInputTaxDeduction", typeof(compilationDeemedInputTaxDeductionType))]
        [XmlElement("deemedInputTaxDeduction", typeof(decimal))]
        public object Item1
        {
            get { return item1Field; }
            set { item1Field = value; }
        }

        [XmlElement("compilationMarginTaxation", typeof(compilationMarginTaxationType))]
        [XmlElement("marginTaxation", typeof(decimal))]
        public object Item2
        {
            get { return item2Field; }
            set { item2Field = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class turnoverTaxRateType
    {
        private string taxRateField;

        private string turnoverField;

        public string taxRate
        {
            get { return taxRateField; }
            set { taxRateField = value; }
        }

        public string turnover
        {
            get { return turnoverField; }
            set { turnoverField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class compilationCompensationExportType
    {
        private verificationCompensationExportType[] verificationCompensationExportField;

        [XmlElement("verificationCompensationExport")]
        public verificationCompensationExportType[] verificationCompensationExport
        {
            get { return verificationCompensationExportField; }
            set { verificationCompensationExportField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class verificationCompensationExportType
    {
        private string invoiceNumberField;

        private DateTime invoiceDateField;

        private string typeOfServiceField;

        private decimal taxRateField;

        private decimal turnoverField;

        [XmlElement(DataType = "token")]
        public string invoiceNumber
        {
            get { return invoiceNumberField; }
            set { invoiceNumberField = value; }
        }

        [XmlElement(DataType = "date")]
        public DateTime invoiceDate
        {
            get { return invoiceDateField; }
            set { invoiceDateField = value; }
        }

        [XmlElement(DataType = "token")]
        public string typeOfService
        {
            get { return typeOfServiceField; }
            set { typeOfServiceField = value; }
        }

        public decimal taxRate
        {
            get { return taxRateField; }
            set { taxRateField = value; }
        }

        public decimal turnover
        {
            get { return turnoverField; }
            set { turnoverField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class compilationDeemedInputTaxDeductionType
    {
        private verificationDeemedInputTaxDeductionType[] verificationDeemedInputTaxDeductionField;

        [XmlElement("verificationDeemedInputTaxDeduction")]
        public verificationDeemedInputTaxDeductionType[] verificationDeemedInputTaxDeduction
        {
            get { return verificationDeemedInputTaxDeductionField; }
            set { verificationDeemedInputTaxDeductionField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class verificationDeemedInputTaxDeductionType
    {
        private turnoverTaxRateType turnoverAndTaxRateField;

        private turnoverTaxRateType marginAndTaxRateField;

        public turnoverTaxRateType turnoverAndTaxRate
        {
            get { return turnoverAndTaxRateField; }
            set { turnoverAndTaxRateField = value; }
        }

        public turnoverTaxRateType marginAndTaxRate
        {
            get { return marginAndTaxRateField; }
            set { marginAndTaxRateField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class compilationMarginTaxationType
    {
        private verificationMarginTaxationType[] verificationMarginTaxationField;

        [XmlElement("verificationMarginTaxation")]
        public verificationMarginTaxationType[] verificationMarginTaxation
        {
            get { return verificationMarginTaxationField; }
            set { verificationMarginTaxationField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class verificationMarginTaxationType
    {
        private turnoverTaxRateType turnoverAndTaxRateField;

        private turnoverTaxRateType marginAndTaxRateField;

        public turnoverTaxRateType turnoverAndTaxRate
        {
            get { return turnoverAndTaxRateField; }
            set { turnoverAndTaxRateField = value; }
        }

        public turnoverTaxRateType marginAndTaxRate
        {
            get { return marginAndTaxRateField; }
            set { marginAndTaxRateField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class netTaxRateMethodType
    {
        private turnoverTaxRateType[] suppliesPerTaxRateField;

        private turnoverTaxRateType[] acquisitionTaxField;

        private object itemField;

        private object item1Field;

        private object item2Field;

        [XmlElement("suppliesPerTaxRate")]
        public turnoverTaxRateType[] suppliesPerTaxRate
        {
            get { return suppliesPerTaxRateField; }
            set { suppliesPerTaxRateField = value; }
        }

        [XmlElement("acquisitionTax")]
        public turnoverTaxRateType[] acquisitionTax
        {
            get { return acquisitionTaxField; }
            set { acquisitionTaxField = value; }
        }

        [XmlElement("compensationExport", typeof(decimal))]
        [XmlElement("compilationCompensationExport", typeof(compilationCompensationExportType))]
        public object Item
        {
            get { return itemField; }
            set { itemField = value; }
        }

        [XmlElement("compilationDeemedInputTaxDeduction", typeof(compilationDeemedInputTaxDeductionType))]
        [XmlElement("deemedInputTaxDeduction", typeof(decimal))]
        public object Item1
        {
            get { return item1Field; }
            set { item1Field = value; }
        }

        [XmlElement("compilationMarginTaxation", typeof(compilationMarginTaxationType))]
        [XmlElement("marginTaxation", typeof(decimal))]
        public object Item2
        {
            get { return item2Field; }
            set { item2Field = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class effectiveReportingMethodType
    {
        private int grossOrNetField;

        private string optedField;

        private bool optedFieldSpecified;

        private turnoverTaxRateType[] suppliesPerTaxRateField;

        private turnoverTaxRateType[] acquisitionTaxField;

        private string inputTaxMaterialAndServicesField;

        private bool inputTaxMaterialAndServicesFieldSpecified;

        private string inputTaxInvestmentsField;

        private bool inputTaxInvestmentsFieldSpecified;

        private string subsequentInputTaxDeductionField;

        private bool subsequentInputTaxDeductionFieldSpecified;

        private string inputTaxCorrectionsField;

        private bool inputTaxCorrectionsFieldSpecified;

        private string inputTaxReductionsField;

        private bool inputTaxReductionsFieldSpecified;

        public int grossOrNet
        {
            get { return grossOrNetField; }
            set { grossOrNetField = value; }
        }

        public string opted
        {
            get { return optedField; }
            set { optedField = value; }
        }

        [XmlIgnore]
        public bool optedSpecified
        {
            get { return optedFieldSpecified; }
            set { optedFieldSpecified = value; }
        }

        [XmlElement("suppliesPerTaxRate")]
        public turnoverTaxRateType[] suppliesPerTaxRate
        {
            get { return suppliesPerTaxRateField; }
            set { suppliesPerTaxRateField = value; }
        }

        [XmlElement("acquisitionTax")]
        public turnoverTaxRateType[] acquisitionTax
        {
            get { return acquisitionTaxField; }
            set { acquisitionTaxField = value; }
        }

        public string inputTaxMaterialAndServices
        {
            get { return inputTaxMaterialAndServicesField; }
            set { inputTaxMaterialAndServicesField = value; }
        }

        [XmlIgnore]
        public bool inputTaxMaterialAndServicesSpecified
        {
            get { return inputTaxMaterialAndServicesFieldSpecified; }
            set { inputTaxMaterialAndServicesFieldSpecified = value; }
        }

        public string inputTaxInvestments
        {
            get { return inputTaxInvestmentsField; }
            set { inputTaxInvestmentsField = value; }
        }

        [XmlIgnore]
        public bool inputTaxInvestmentsSpecified
        {
            get { return inputTaxInvestmentsFieldSpecified; }
            set { inputTaxInvestmentsFieldSpecified = value; }
        }

        public string subsequentInputTaxDeduction
        {
            get { return subsequentInputTaxDeductionField; }
            set { subsequentInputTaxDeductionField = value; }
        }

        [XmlIgnore]
        public bool subsequentInputTaxDeductionSpecified
        {
            get { return subsequentInputTaxDeductionFieldSpecified; }
            set { subsequentInputTaxDeductionFieldSpecified = value; }
        }

        public string inputTaxCorrections
        {
            get { return inputTaxCorrectionsField; }
            set { inputTaxCorrectionsField = value; }
        }

        [XmlIgnore]
        public bool inputTaxCorrectionsSpecified
        {
            get { return inputTaxCorrectionsFieldSpecified; }
            set { inputTaxCorrectionsFieldSpecified = value; }
        }

        public string inputTaxReductions
        {
            get { return inputTaxReductionsField; }
            set { inputTaxReductionsField = value; }
        }

        [XmlIgnore]
        public bool inputTaxReductionsSpecified
        {
            get { return inputTaxReductionsFieldSpecified; }
            set { inputTaxReductionsFieldSpecified = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class variousDeductionType
    {
        private string amountVariousDeductionField;

        private string descriptionVariousDeductionField;

        public string amountVariousDeduction
        {
            get { return amountVariousDeductionField; }
            set { amountVariousDeductionField = value; }
        }

        [XmlElement(DataType = "token")]
        public string descriptionVariousDeduction
        {
            get { return descriptionVariousDeductionField; }
            set { descriptionVariousDeductionField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public class turnoverComputationType
    {
        private string totalConsiderationField;

        private string suppliesToForeignCountriesField;

        private bool suppliesToForeignCountriesFieldSpecified;

        private string suppliesAbroadField;

        private bool suppliesAbroadFieldSpecified;

        private string transferNotificationProcedureField;

        private bool transferNotificationProcedureFieldSpecified;

        private string suppliesExemptFromTaxField;

        private bool suppliesExemptFromTaxFieldSpecified;

        private string reductionOfConsiderationField;

        private bool reductionOfConsiderationFieldSpecified;

        private variousDeductionType variousDeductionField;

        public string totalConsideration
        {
            get { return totalConsiderationField; }
            set { totalConsiderationField = value; }
        }

        public string suppliesToForeignCountries
        {
            get { return suppliesToForeignCountriesField; }
            set { suppliesToForeignCountriesField = value; }
        }

        [XmlIgnore]
        public bool suppliesToForeignCountriesSpecified
        {
            get { return suppliesToForeignCountriesFieldSpecified; }
            set { suppliesToForeignCountriesFieldSpecified = value; }
        }

        public string suppliesAbroad
        {
            get { return suppliesAbroadField; }
            set { suppliesAbroadField = value; }
        }

        [XmlIgnore]
        public bool suppliesAbroadSpecified
        {
            get { return suppliesAbroadFieldSpecified; }
            set { suppliesAbroadFieldSpecified = value; }
        }

        public string transferNotificationProcedure
        {
            get { return transferNotificationProcedureField; }
            set { transferNotificationProcedureField = value; }
        }

        [XmlIgnore]
        public bool transferNotificationProcedureSpecified
        {
            get { return transferNotificationProcedureFieldSpecified; }
            set { transferNotificationProcedureFieldSpecified = value; }
        }

        public string suppliesExemptFromTax
        {
            get { return suppliesExemptFromTaxField; }
            set { suppliesExemptFromTaxField = value; }
        }

        [XmlIgnore]
        public bool suppliesExemptFromTaxSpecified
        {
            get { return suppliesExemptFromTaxFieldSpecified; }
            set { suppliesExemptFromTaxFieldSpecified = value; }
        }

        public string reductionOfConsideration
        {
            get { return reductionOfConsiderationField; }
            set { reductionOfConsiderationField = value; }
        }

        [XmlIgnore]
        public bool reductionOfConsiderationSpecified
        {
            get { return reductionOfConsiderationFieldSpecified; }
            set { reductionOfConsiderationFieldSpecified = value; }
        }

        public variousDeductionType variousDeduction
        {
            get { return variousDeductionField; }
            set { variousDeductionField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0058/5")]
    public class sendingApplicationType
    {
        private string manufacturerField;

        private string productField;

        private string productVersionField;

        [XmlElement(DataType = "token")]
        public string manufacturer
        {
            get { return manufacturerField; }
            set { manufacturerField = value; }
        }

        [XmlElement(DataType = "token")]
        public string product
        {
            get { return productField; }
            set { productField = value; }
        }

        [XmlElement(DataType = "token")]
        public string productVersion
        {
            get { return productVersionField; }
            set { productVersionField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0058/5")]
    public class partialDeliveryType
    {
        private string uniqueIdDeliveryField;

        private string totalNumberOfPackagesField;

        private string numberOfActualPackageField;

        [XmlElement(DataType = "token")]
        public string uniqueIdDelivery
        {
            get { return uniqueIdDeliveryField; }
            set { uniqueIdDeliveryField = value; }
        }

        [XmlElement(DataType = "nonNegativeInteger")]
        public string totalNumberOfPackages
        {
            get { return totalNumberOfPackagesField; }
            set { totalNumberOfPackagesField = value; }
        }

        [XmlElement(DataType = "nonNegativeInteger")]
        public string numberOfActualPackage
        {
            get { return numberOfActualPackageField; }
            set { numberOfActualPackageField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0058/5")]
    public class namedMetaDataType
    {
        private string metaDataNameField;

        private string metaDataValueField;

        [XmlElement(DataType = "token")]
        public string metaDataName
        {
            get { return metaDataNameField; }
            set { metaDataNameField = value; }
        }

        [XmlElement(DataType = "token")]
        public string metaDataValue
        {
            get { return metaDataValueField; }
            set { metaDataValueField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.ech.ch/xmlns/eCH-0058/5")]
    public class infoType
    {
        private object itemField;

        [XmlElement("negativeReport", typeof(infoTypeNegativeReport))]
        [XmlElement("positiveReport", typeof(infoTypePositiveReport))]
        public object Item
        {
            get { return itemField; }
            set { itemField = value; }
        }
    }
    [GeneratedCode("xsd", "4.7.3081.0")]
    [DebuggerStepThrough]
    [Serializable]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true, Namespace = "http://www.ech.ch/xmlns/eCH-0058/5")]
    public class infoTypeNegativeReport
    {
        private object noticeField;

        private object dataField;

        public object notice
        {
            get { return noticeField; }
            set { noticeField = value; }
        }

        public object data
        {
            get { return dataField; }
            set { dataField = value; }
        }
    }
}
