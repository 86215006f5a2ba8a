#pragma warning disable 1591

// The CRM 3.0 web service's proxy (web reference CRM3SDK, /MSCRMServices/2006/CrmService.asmx), with the
// operations, queries and entity fields the MSCRM add-in uses. The add-in sets Url from its Server setting.
namespace addinMeldeRo.CRM3SDK {
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CrmServiceSoap", Namespace=Ns.WS)]
    public partial class CrmService : SoapHttpClientProtocol {
        
        /// <remarks/>
        [SoapDocumentMethodAttribute(Ns.WS + "/Execute", RequestNamespace=Ns.WS, ResponseNamespace=Ns.WS, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("Response")]
        public Response Execute(Request Request) {
            object[] results = this.Invoke("Execute", new object[] {
                        Request});
            return ((Response)(results[0]));
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute(Ns.WS + "/RetrieveMultiple", RequestNamespace=Ns.WS, ResponseNamespace=Ns.WS, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("RetrieveMultipleResult")]
        public BusinessEntityCollection RetrieveMultiple(QueryBase query) {
            object[] results = this.Invoke("RetrieveMultiple", new object[] {
                        query});
            return ((BusinessEntityCollection)(results[0]));
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute(Ns.WS + "/Retrieve", RequestNamespace=Ns.WS, ResponseNamespace=Ns.WS, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("RetrieveResult")]
        public BusinessEntity Retrieve(string entityName, System.Guid id, ColumnSetBase columnSet) {
            object[] results = this.Invoke("Retrieve", new object[] {
                        entityName,
                        id,
                        columnSet});
            return ((BusinessEntity)(results[0]));
        }
    }
    
    internal static class Ns {
        public const string WS = "http://schemas.microsoft.com/crm/2006/WebServices";
        public const string Query = "http://schemas.microsoft.com/crm/2006/Query";
        public const string Core = "http://schemas.microsoft.com/crm/2006/CoreTypes";
    }
    
    [XmlInclude(typeof(WhoAmIRequest))]
    [XmlType(Namespace=Ns.WS)]
    public abstract partial class Request { }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class WhoAmIRequest : Request { }
    
    [XmlInclude(typeof(WhoAmIResponse))]
    [XmlType(Namespace=Ns.WS)]
    public abstract partial class Response { }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class WhoAmIResponse : Response { }
    
    [XmlInclude(typeof(QueryExpression))]
    [XmlType(Namespace=Ns.Query)]
    public abstract partial class QueryBase {
        public ColumnSetBase ColumnSet;
        public string EntityName;
    }
    
    [XmlType(Namespace=Ns.Query)]
    public partial class QueryExpression : QueryBase {
        public FilterExpression Criteria;
        public PagingInfo PageInfo;
    }
    
    [XmlInclude(typeof(AllColumns))]
    [XmlType(Namespace=Ns.Query)]
    public abstract partial class ColumnSetBase { }
    
    [XmlType(Namespace=Ns.Query)]
    public partial class AllColumns : ColumnSetBase { }
    
    [XmlType(Namespace=Ns.Query)]
    public partial class FilterExpression {
        public LogicalOperator FilterOperator;
        [XmlArrayItem(IsNullable=false)]
        public ConditionExpression[] Conditions;
        [XmlArrayItem(IsNullable=false)]
        public FilterExpression[] Filters;
    }
    
    [XmlType(Namespace=Ns.Query)]
    public partial class ConditionExpression {
        public string AttributeName;
        public ConditionOperator Operator;
        [XmlArrayItem("Value")]
        public string[] Values;
    }
    
    [XmlType(Namespace=Ns.Query)]
    public enum LogicalOperator { And, Or }
    
    [XmlType(Namespace=Ns.Query)]
    public enum ConditionOperator { Like }
    
    [XmlType(Namespace=Ns.Query)]
    public partial class PagingInfo {
        public int Count;
        public int PageNumber;
        public string PagingCookie;
    }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class BusinessEntityCollection {
        [XmlArrayItem(IsNullable=false)]
        public BusinessEntity[] BusinessEntities;
        [XmlAttribute] public string EntityName;
        [XmlAttribute] public bool MoreRecords;
        [XmlAttribute] public string PagingCookie;
    }
    
    [XmlType(Namespace=Ns.WS)]
    public enum EntityName { account, contact, lead, systemuser }
    
    [XmlType(Namespace=Ns.Core)]
    public partial class Key {
        [XmlText] public System.Guid Value;
    }
    
    [XmlType(Namespace=Ns.Core)]
    public partial class Customer {
        [XmlAttribute] public string name;
        [XmlText] public System.Guid Value;
    }
    
    [XmlType(Namespace=Ns.Core)]
    public partial class CrmMoney {
        [XmlAttribute] public string formattedvalue;
        [XmlText] public decimal Value;
    }
    
    [XmlType(Namespace=Ns.Core)]
    public partial class CrmBoolean {
        [XmlAttribute] public string name;
        [XmlText] public bool Value;
    }
    
    [XmlInclude(typeof(account))]
    [XmlInclude(typeof(contact))]
    [XmlInclude(typeof(lead))]
    [XmlInclude(typeof(systemuser))]
    [XmlType(Namespace=Ns.WS)]
    public abstract partial class BusinessEntity { }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class account : BusinessEntity {
        public Key accountid;
        public string name, accountnumber, tickersymbol, telephone1, telephone2, telephone3, fax, description, emailaddress1, emailaddress2, emailaddress3, websiteurl;
        public CrmMoney creditlimit;
        public CrmBoolean creditonhold;
        public string address1_line1, address1_line2, address1_line3, address1_city, address1_county, address1_stateorprovince, address1_postalcode, address1_country, address1_telephone1, address1_telephone2, address1_telephone3;
        public string address2_line1, address2_line2, address2_line3, address2_city, address2_county, address2_stateorprovince, address2_postalcode, address2_country, address2_telephone1, address2_telephone2, address2_telephone3;
    }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class contact : BusinessEntity {
        public Key contactid;
        public string fullname;
        public Customer parentcustomerid;
        public string telephone1, telephone2, telephone3, mobilephone, pager, fax, department, description, emailaddress1, emailaddress2, emailaddress3, jobtitle, websiteurl;
        public CrmMoney creditlimit;
        public CrmBoolean creditonhold;
        public string address1_line1, address1_line2, address1_line3, address1_city, address1_county, address1_stateorprovince, address1_postalcode, address1_country, address1_telephone1, address1_telephone2, address1_telephone3;
        public string address2_line1, address2_line2, address2_line3, address2_city, address2_county, address2_stateorprovince, address2_postalcode, address2_country, address2_telephone1, address2_telephone2, address2_telephone3;
    }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class lead : BusinessEntity {
        public Key leadid;
        public string fullname, companyname, subject, telephone1, telephone2, telephone3, mobilephone, pager, fax, description, emailaddress1, emailaddress2, emailaddress3, jobtitle, websiteurl;
        public string address1_line1, address1_line2, address1_line3, address1_city, address1_county, address1_stateorprovince, address1_postalcode, address1_country;
        public string address2_line1, address2_line2, address2_line3, address2_city, address2_county, address2_stateorprovince, address2_postalcode, address2_country;
    }
    
    [XmlType(Namespace=Ns.WS)]
    public partial class systemuser : BusinessEntity {
        public Key systemuserid;
        public string fullname, domainname, homephone, mobilephone, internalemailaddress, personalemailaddress, mobilealertemail, jobtitle, photourl, skills, windowsliveid;
        public string address1_line1, address1_line2, address1_line3, address1_city, address1_county, address1_stateorprovince, address1_postalcode, address1_country, address1_telephone1, address1_telephone2;
        public string address2_line1, address2_line2, address2_line3, address2_city, address2_county, address2_stateorprovince, address2_postalcode, address2_country;
    }
}
