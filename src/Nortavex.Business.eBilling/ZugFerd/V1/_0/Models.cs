namespace Nortavex.Business.eBilling.ZugFerd.V1._0
{
    #region v1.0

    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:ferd:CrossIndustryDocument:invoice:1p0")]
    [System.Xml.Serialization.XmlRootAttribute("CrossIndustryDocument", Namespace = "urn:ferd:CrossIndustryDocument:invoice:1p0", IsNullable = false)]
    public class CrossIndustryDocumentType
    {

        private ExchangedDocumentContextType specifiedExchangedDocumentContextField;

        private ExchangedDocumentType headerExchangedDocumentField;

        private SupplyChainTradeTransactionType specifiedSupplyChainTradeTransactionField;

        /// <remarks/>
        public ExchangedDocumentContextType SpecifiedExchangedDocumentContext
        {
            get
            {
                return this.specifiedExchangedDocumentContextField;
            }
            set
            {
                this.specifiedExchangedDocumentContextField = value;
            }
        }

        /// <remarks/>
        public ExchangedDocumentType HeaderExchangedDocument
        {
            get
            {
                return this.headerExchangedDocumentField;
            }
            set
            {
                this.headerExchangedDocumentField = value;
            }
        }

        /// <remarks/>
        public SupplyChainTradeTransactionType SpecifiedSupplyChainTradeTransaction
        {
            get
            {
                return this.specifiedSupplyChainTradeTransactionField;
            }
            set
            {
                this.specifiedSupplyChainTradeTransactionField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class ExchangedDocumentContextType
    {

        private IndicatorType testIndicatorField;

        private DocumentContextParameterType[] businessProcessSpecifiedDocumentContextParameterField;

        private DocumentContextParameterType[] guidelineSpecifiedDocumentContextParameterField;

        /// <remarks/>
        public IndicatorType TestIndicator
        {
            get
            {
                return this.testIndicatorField;
            }
            set
            {
                this.testIndicatorField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("BusinessProcessSpecifiedDocumentContextParameter")]
        public DocumentContextParameterType[] BusinessProcessSpecifiedDocumentContextParameter
        {
            get
            {
                return this.businessProcessSpecifiedDocumentContextParameterField;
            }
            set
            {
                this.businessProcessSpecifiedDocumentContextParameterField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("GuidelineSpecifiedDocumentContextParameter")]
        public DocumentContextParameterType[] GuidelineSpecifiedDocumentContextParameter
        {
            get
            {
                return this.guidelineSpecifiedDocumentContextParameterField;
            }
            set
            {
                this.guidelineSpecifiedDocumentContextParameterField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class ReferencedProductType
    {

        private IDType[] globalIDField;

        private IDType sellerAssignedIDField;

        private IDType buyerAssignedIDField;

        private TextType[] nameField;

        private TextType[] descriptionField;

        private QuantityType[] unitQuantityField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("GlobalID")]
        public IDType[] GlobalID
        {
            get
            {
                return this.globalIDField;
            }
            set
            {
                this.globalIDField = value;
            }
        }

        /// <remarks/>
        public IDType SellerAssignedID
        {
            get
            {
                return this.sellerAssignedIDField;
            }
            set
            {
                this.sellerAssignedIDField = value;
            }
        }

        /// <remarks/>
        public IDType BuyerAssignedID
        {
            get
            {
                return this.buyerAssignedIDField;
            }
            set
            {
                this.buyerAssignedIDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Name")]
        public TextType[] Name
        {
            get
            {
                return this.nameField;
            }
            set
            {
                this.nameField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("Description")]
        public TextType[] Description
        {
            get
            {
                return this.descriptionField;
            }
            set
            {
                this.descriptionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("UnitQuantity")]
        public QuantityType[] UnitQuantity
        {
            get
            {
                return this.unitQuantityField;
            }
            set
            {
                this.unitQuantityField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public class IDType
    {

        private string schemeIDField;

        private string schemeAgencyIDField;

        private string valueField;

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute(DataType = "token")]
        public string schemeID
        {
            get
            {
                return this.schemeIDField;
            }
            set
            {
                this.schemeIDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute(DataType = "token")]
        public string schemeAgencyID
        {
            get
            {
                return this.schemeAgencyIDField;
            }
            set
            {
                this.schemeAgencyIDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlTextAttribute(DataType = "token")]
        public string Value
        {
            get
            {
                return this.valueField;
            }
            set
            {
                this.valueField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
    public class CodeType
    {

        private string listIDField;

        private string listVersionIDField;

        private string valueField;

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute(DataType = "token")]
        public string listID
        {
            get
            {
                return this.listIDField;
            }
            set
            {
                this.listIDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute(DataType = "token")]
        public string listVersionID
        {
            get
            {
                return this.listVersionIDField;
            }
            set
            {
                this.listVersionIDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlTextAttribute(DataType = "token")]
        public string Value
        {
            get
            {
                return this.valueField;
            }
            set
            {
                this.valueField = value;
            }
        }
    }

    #endregion
}
