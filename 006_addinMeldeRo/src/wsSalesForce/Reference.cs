#pragma warning disable 1591

// The Salesforce partner web service's proxy (API 26.0, web reference wsSalesForce), with the
// operations and the types the SalesForce add-in uses. Document/literal: the calls in
// urn:partner.soap.sforce.com, the records' fields in urn:sobject.partner.soap.sforce.com.
// The add-in sets Url (its LoginURL setting, then the serverUrl the login answers).
namespace addinMeldeRo.wsSalesForce {
    using System.Web.Services.Protocols;
    using System.Xml;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="SoapBinding", Namespace="urn:partner.soap.sforce.com")]
    public partial class SforceService : SoapHttpClientProtocol {
        
        public SessionHeader SessionHeaderValue;
        
        /// <remarks/>
        public SforceService() {
            this.Url = "https://login.salesforce.com/services/Soap/u/26.0";
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public LoginResult login(string username, string password) {
            object[] results = this.Invoke("login", new object[] {
                        username,
                        password});
            return ((LoginResult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public DescribeSObjectResult[] describeSObjects([XmlElement("sObjectType")] string[] sObjectType) {
            object[] results = this.Invoke("describeSObjects", new object[] {
                        sObjectType});
            return ((DescribeSObjectResult[])(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public DescribeSObjectResult describeSObject(string sObjectType) {
            object[] results = this.Invoke("describeSObject", new object[] {
                        sObjectType});
            return ((DescribeSObjectResult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public SearchResult search(string searchString) {
            object[] results = this.Invoke("search", new object[] {
                        searchString});
            return ((SearchResult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public QueryResult query(string queryString) {
            object[] results = this.Invoke("query", new object[] {
                        queryString});
            return ((QueryResult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public QueryResult queryMore(string queryLocator) {
            object[] results = this.Invoke("queryMore", new object[] {
                        queryLocator});
            return ((QueryResult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result", IsNullable=true)]
        public sObject[] retrieve(string fieldList, string sObjectType, [XmlElement("ids")] string[] ids) {
            object[] results = this.Invoke("retrieve", new object[] {
                        fieldList,
                        sObjectType,
                        ids});
            return ((sObject[])(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute("", RequestNamespace="urn:partner.soap.sforce.com", ResponseNamespace="urn:partner.soap.sforce.com", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void logout() {
            this.Invoke("logout", new object[0]);
        }
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    [XmlRoot(Namespace="urn:partner.soap.sforce.com", IsNullable=false)]
    public partial class SessionHeader : SoapHeader {
        public string sessionId;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class LoginResult {
        public bool passwordExpired;
        public string serverUrl;
        public string sessionId;
    }
    
    /// <summary>A record: its type and Id, then its fields as the service sends them.</summary>
    [XmlType(Namespace="urn:sobject.partner.soap.sforce.com")]
    public partial class sObject {
        public string type;
        [XmlElement(IsNullable=true)]
        public string Id;
        [XmlAnyElement()]
        public XmlElement[] Any;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class QueryResult {
        [XmlElement(IsNullable=true)]
        public string queryLocator;
        [XmlElement("records", IsNullable=true)]
        public sObject[] records;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class SearchResult {
        [XmlElement("searchRecords")]
        public SearchRecord[] searchRecords;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class SearchRecord {
        public sObject record;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class DescribeSObjectResult {
        [XmlElement("fields")]
        public Field[] fields;
        public string name;
        public bool queryable;
        public bool retrieveable;
        public bool searchable;
        public string urlDetail;
        public string urlNew;
    }
    
    /// <remarks/>
    [XmlType(Namespace="urn:partner.soap.sforce.com")]
    public partial class Field {
        public bool filterable;
        public string name;
    }
}
