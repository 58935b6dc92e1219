namespace Nortavex.Business.eBilling.ZugFerd.V2._2
{
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Xml.Serialization;

    [GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
    [XmlRootAttribute("CrossIndustryInvoice", Namespace="urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100", IsNullable=false)]
    public class CrossIndustryInvoiceType
    {
        private ExchangedDocumentContextType exchangedDocumentContextField;

        private ExchangedDocumentType exchangedDocumentField;

        private SupplyChainTradeTransactionType supplyChainTradeTransactionField;

        public ExchangedDocumentContextType ExchangedDocumentContext
        {
            get
            {
                return exchangedDocumentContextField;
            }
            set
            {
                exchangedDocumentContextField = value;
            }
        }

        public ExchangedDocumentType ExchangedDocument
        {
            get
            {
                return exchangedDocumentField;
            }
            set
            {
                exchangedDocumentField = value;
            }
        }

        public SupplyChainTradeTransactionType SupplyChainTradeTransaction
        {
            get
            {
                return supplyChainTradeTransactionField;
            }
            set
            {
                supplyChainTradeTransactionField = value;
            }
        }
    }

    [GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public class ExchangedDocumentContextType
    {
        private IndicatorType testIndicatorField;

        private DocumentContextParameterType businessProcessSpecifiedDocumentContextParameterField;

        private DocumentContextParameterType guidelineSpecifiedDocumentContextParameterField;

        public IndicatorType TestIndicator
        {
            get
            {
                return testIndicatorField;
            }
            set
            {
                testIndicatorField = value;
            }
        }

        public DocumentContextParameterType BusinessProcessSpecifiedDocumentContextParameter
        {
            get
            {
                return businessProcessSpecifiedDocumentContextParameterField;
            }
            set
            {
                businessProcessSpecifiedDocumentContextParameterField = value;
            }
        }

        public DocumentContextParameterType GuidelineSpecifiedDocumentContextParameter
        {
            get
            {
                return guidelineSpecifiedDocumentContextParameterField;
            }
            set
            {
                guidelineSpecifiedDocumentContextParameterField = value;
            }
        }
    }
}
