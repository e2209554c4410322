using System.Xml.Serialization;

namespace ObriTra {
[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class CustomerRegistrationMessage
{
    private CustomerRegistration[] customerRegistrationField;
    private string versionField;

    public CustomerRegistrationMessage()
    {
        this.versionField = "2.0";
    }
    
    [System.Xml.Serialization.XmlElementAttribute("CustomerRegistration")]
    public CustomerRegistration[] CustomerRegistration
    {
        get
        {
            return this.customerRegistrationField;
        }
        set
        {
            this.customerRegistrationField = value;
        }
    }
    
    [System.Xml.Serialization.XmlAttributeAttribute()]
    public string version
    {
        get
        {
            return this.versionField;
        }
        set
        {
            this.versionField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class CustomerRegistration
{
    
    private CustomerRegistrationSubscriptionType subscriptionTypeField;
    
    private string billerIDField;
    
    private string recipientIDField;
    
    private CustomerRegistrationRecipientType recipientTypeField;
    
    private CustomerRegistrationLanguage languageField;
    
    private CustomerRegistrationCustomerNameAddress customerNameAddressField;
    
    private string emailField;
    
    private string uIDField;
    
    private string creditAccountField;
    
    private string creditorReferenceField;
    
    private CustomerSubscriptionFormField[] customerSubscriptionFormFieldField;
    
    public CustomerRegistrationSubscriptionType SubscriptionType
    {
        get
        {
            return this.subscriptionTypeField;
        }
        set
        {
            this.subscriptionTypeField = value;
        }
    }
    
    public string BillerID
    {
        get
        {
            return this.billerIDField;
        }
        set
        {
            this.billerIDField = value;
        }
    }
    
    public string RecipientID
    {
        get
        {
            return this.recipientIDField;
        }
        set
        {
            this.recipientIDField = value;
        }
    }
    
    public CustomerRegistrationRecipientType RecipientType
    {
        get
        {
            return this.recipientTypeField;
        }
        set
        {
            this.recipientTypeField = value;
        }
    }
    
    public CustomerRegistrationLanguage Language
    {
        get
        {
            return this.languageField;
        }
        set
        {
            this.languageField = value;
        }
    }
    
    public CustomerRegistrationCustomerNameAddress CustomerNameAddress
    {
        get
        {
            return this.customerNameAddressField;
        }
        set
        {
            this.customerNameAddressField = value;
        }
    }
    
    public string Email
    {
        get
        {
            return this.emailField;
        }
        set
        {
            this.emailField = value;
        }
    }
    
    public string UID
    {
        get
        {
            return this.uIDField;
        }
        set
        {
            this.uIDField = value;
        }
    }
    
    public string CreditAccount
    {
        get
        {
            return this.creditAccountField;
        }
        set
        {
            this.creditAccountField = value;
        }
    }
    
    public string CreditorReference
    {
        get
        {
            return this.creditorReferenceField;
        }
        set
        {
            this.creditorReferenceField = value;
        }
    }
    
    [System.Xml.Serialization.XmlElementAttribute("CustomerSubscriptionFormField")]
    public CustomerSubscriptionFormField[] CustomerSubscriptionFormField
    {
        get
        {
            return this.customerSubscriptionFormFieldField;
        }
        set
        {
            this.customerSubscriptionFormFieldField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
public partial class CustomerRegistrationCustomerNameAddress
{
    
    private object itemField;
    
    private string addressField;
    
    private string zipField;
    
    private string cityField;
    
    private CustomerRegistrationCustomerNameAddressCountry countryField;
    
    [System.Xml.Serialization.XmlElementAttribute("NameCompany", typeof(NameCompany))]
    [System.Xml.Serialization.XmlElementAttribute("NamePrivate", typeof(NamePrivate))]
    public object Item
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
    
    public string Address
    {
        get
        {
            return this.addressField;
        }
        set
        {
            this.addressField = value;
        }
    }
    
    public string Zip
    {
        get
        {
            return this.zipField;
        }
        set
        {
            this.zipField = value;
        }
    }
    
    public string City
    {
        get
        {
            return this.cityField;
        }
        set
        {
            this.cityField = value;
        }
    }
    
    public CustomerRegistrationCustomerNameAddressCountry Country
    {
        get
        {
            return this.countryField;
        }
        set
        {
            this.countryField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class NameCompany
{
    
    private string companyNameField;
    
    public string CompanyName
    {
        get
        {
            return this.companyNameField;
        }
        set
        {
            this.companyNameField = value;
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
public partial class CustomerSubscriptionFormField
{
    
    private string technicalIDField;
    
    private string valueField;
    
    public string TechnicalID
    {
        get
        {
            return this.technicalIDField;
        }
        set
        {
            this.technicalIDField = value;
        }
    }
    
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

[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.4084.0")]
[System.SerializableAttribute()]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
[System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
public partial class NamePrivate
{
    
    private string givenNameField;
    
    private string familyNameField;
    
    public string GivenName
    {
        get
        {
            return this.givenNameField;
        }
        set
        {
            this.givenNameField = value;
        }
    }
    
    public string FamilyName
    {
        get
        {
            return this.familyNameField;
        }
        set
        {
            this.familyNameField = value;
        }
    }
}
}
