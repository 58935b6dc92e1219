namespace Nortavex.Business.Finance.VatDeclaration
{
using System.Xml.Serialization;

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
[System.SerializableAttribute()]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.ech.ch/xmlns/eCH-0058/5")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
public partial class infoTypePositiveReport {
    
    private object noticeField;
    
    private object dataField;
    
    /// <remarks/>
    public object notice {
        get {
            return this.noticeField;
        }
        set {
            this.noticeField = value;
        }
    }
    
    /// <remarks/>
    public object data {
        get {
            return this.dataField;
        }
        set {
            this.dataField = value;
        }
    }
}

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
[System.SerializableAttribute()]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.ech.ch/xmlns/eCH-0097/3")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.ech.ch/xmlns/eCH-0097/3", IsNullable=false)]
public partial class organisationIdentificationRoot {
    
    private organisationIdentificationType organisationIdentificationField;
    
    /// <remarks/>
    public organisationIdentificationType organisationIdentification {
        get {
            return this.organisationIdentificationField;
        }
        set {
            this.organisationIdentificationField = value;
        }
    }
}

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.ech.ch/xmlns/eCH-0097/3")]
public partial class organisationIdentificationType {
    
    private uidStructureType uidField;
    
    private namedOrganisationIdType localOrganisationIdField;
    
    private namedOrganisationIdType[] otherOrganisationIdField;
    
    private string organisationNameField;
    
    private string organisationLegalNameField;
    
    private string organisationAdditionalNameField;
    
    private string legalFormField;
    
    /// <remarks/>
    public uidStructureType uid {
        get {
            return this.uidField;
        }
        set {
            this.uidField = value;
        }
    }
    
    /// <remarks/>
    public namedOrganisationIdType localOrganisationId {
        get {
            return this.localOrganisationIdField;
        }
        set {
            this.localOrganisationIdField = value;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute("OtherOrganisationId")]
    public namedOrganisationIdType[] OtherOrganisationId {
        get {
            return this.otherOrganisationIdField;
        }
        set {
            this.otherOrganisationIdField = value;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(DataType="token")]
    public string organisationName {
        get {
            return this.organisationNameField;
        }
        set {
            this.organisationNameField = value;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(DataType="token")]
    public string organisationLegalName {
        get {
            return this.organisationLegalNameField;
        }
        set {
            this.organisationLegalNameField = value;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(DataType="token")]
    public string organisationAdditionalName {
        get {
            return this.organisationAdditionalNameField;
        }
        set {
            this.organisationAdditionalNameField = value;
        }
    }


    public string legalForm {
        get {
            return this.legalFormField;
        }
        set {
            this.legalFormField = value;
        }
    }
}

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.7.3081.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.ech.ch/xmlns/eCH-0097/3")]
public partial class namedOrganisationIdType {
    
    private string organisationIdCategoryField;
    
    private string organisationIdField;
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(DataType="token")]
    public string organisationIdCategory {
        get {
            return this.organisationIdCategoryField;
        }
        set {
            this.organisationIdCategoryField = value;
        }
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(DataType="token")]
    public string organisationId {
        get {
            return this.organisationIdField;
        }
        set {
            this.organisationIdField = value;
        }
    }
}
}
