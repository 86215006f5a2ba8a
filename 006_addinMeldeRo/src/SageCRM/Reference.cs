#pragma warning disable 1591

// Sage CRM's web service proxy (web reference SageCRM, {CRM}/eware.dll/WebServices/SOAP), with the
// operations and types the Sage add-in uses. The add-in's URL setting gives the address; the
// stand-in web CRM site (stubs/CRMSite, route /sage/) answers these operations.
namespace addinMeldeRo.SageCRM {
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="WebServiceSoap", Namespace=WebService.Ns)]
    public partial class WebService : SoapHttpClientProtocol {
        
        internal const string Ns = "http://tempuri.org/";
        
        private SessionHeader sessionHeaderValueField;
        
        /// <remarks/>
        public WebService() {
            this.Url = "http://127.0.0.1/crm/eware.dll/WebServices/SOAP";
        }
        
        public SessionHeader SessionHeaderValue {
            get {
                return this.sessionHeaderValueField;
            }
            set {
                this.sessionHeaderValueField = value;
            }
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute(Ns + "/logon", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public logonresult logon(string username, string password) {
            object[] results = this.Invoke("logon", new object[] {
                        username,
                        password});
            return ((logonresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/logoff", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void logoff(string sessionId) {
            this.Invoke("logoff", new object[] {
                        sessionId});
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/getversionstring", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public getversionstringresult getversionstring() {
            object[] results = this.Invoke("getversionstring", new object[0]);
            return ((getversionstringresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/query", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryresult query(string queryString, string entityname) {
            object[] results = this.Invoke("query", new object[] {
                        queryString,
                        entityname});
            return ((queryresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/next", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryresult next() {
            object[] results = this.Invoke("next", new object[0]);
            return ((queryresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/queryentity", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryentityresult queryentity(int entityid, string entityname) {
            object[] results = this.Invoke("queryentity", new object[] {
                        entityid,
                        entityname});
            return ((queryentityresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/queryrecord", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryrecordresult queryrecord(string fieldlist, string queryString, string entityname, string orderby) {
            object[] results = this.Invoke("queryrecord", new object[] {
                        fieldlist,
                        queryString,
                        entityname,
                        orderby});
            return ((queryrecordresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/nextqueryrecord", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryrecordresult nextqueryrecord() {
            object[] results = this.Invoke("nextqueryrecord", new object[0]);
            return ((queryrecordresult)(results[0]));
        }
        
        /// <remarks/>
        [SoapHeaderAttribute("SessionHeaderValue")]
        [SoapDocumentMethodAttribute(Ns + "/queryidnodate", RequestNamespace=Ns, ResponseNamespace=Ns, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public queryidnodateresult queryidnodate(string queryString, string entityname, bool deleted) {
            object[] results = this.Invoke("queryidnodate", new object[] {
                        queryString,
                        entityname,
                        deleted});
            return ((queryidnodateresult)(results[0]));
        }
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    [XmlRoot(Namespace=WebService.Ns, IsNullable=false)]
    public partial class SessionHeader : SoapHeader {
        public string sessionId;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class logonresult {
        public string sessionid;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class getversionstringresult {
        public string versionstring;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class queryresult {
        [XmlElement("records")]
        public ewarebase[] records;
        public bool more;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class queryentityresult {
        public ewarebase records;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class queryrecordresult {
        [XmlElement("records")]
        public crmrecord[] records;
        public bool more;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class queryidnodateresult {
        [XmlElement("records")]
        public aisid[] records;
    }
    
    /// <summary>A row of queryrecord: its fields in the order asked.</summary>
    [XmlType(Namespace=WebService.Ns)]
    public partial class crmrecord {
        [XmlElement("records")]
        public recordfield[] records;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class recordfield {
        public string value;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class aisid {
        public int id;
    }
    
    /// <summary>An entity of the CRM; the answer names its kind with xsi:type.</summary>
    [XmlType(Namespace=WebService.Ns)]
    [XmlInclude(typeof(company))]
    [XmlInclude(typeof(person))]
    [XmlInclude(typeof(lead))]
    [XmlInclude(typeof(address))]
    [XmlInclude(typeof(phone))]
    [XmlInclude(typeof(email))]
    public abstract partial class ewarebase {
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class ewarebaselist {
        [XmlElement("records")]
        public ewarebase[] records;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class company : ewarebase {
        public int companyid;
        [XmlIgnore]
        public bool companyidSpecified;
        public string name;
        public string emailaddress;
        public ewarebaselist address;
        public ewarebaselist phone;
        public ewarebaselist email;
        public int primaryaddressid;
        [XmlIgnore]
        public bool primaryaddressidSpecified;
        public string phonecountrycode;
        public string phoneareacode;
        public string phonenumber;
        public string status;
        public string type;
        public string website;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class person : ewarebase {
        public int personid;
        [XmlIgnore]
        public bool personidSpecified;
        public string title;
        public string salutation;
        public string firstname;
        public string middlename;
        public string lastname;
        public string suffix;
        public int companyid;
        [XmlIgnore]
        public bool companyidSpecified;
        public string emailaddress;
        public ewarebaselist address;
        public ewarebaselist phone;
        public ewarebaselist email;
        public int primaryaddressid;
        [XmlIgnore]
        public bool primaryaddressidSpecified;
        public string phonecountrycode;
        public string phoneareacode;
        public string phonenumber;
        public string department;
        public string status;
        public string website;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class lead : ewarebase {
        public int leadid;
        public string persontitle;
        public string personsalutation;
        public string personfirstname;
        public string personmiddlename;
        public string personlastname;
        public string personemail;
        public string personphonecountrycode;
        public string personphoneareacode;
        public string personphonenumber;
        public string companyname;
        public string companyaddress1;
        public string companyaddress2;
        public string companyaddress3;
        public string companyaddress4;
        public string companycity;
        public string companycountry;
        public string companypostcode;
        public string companystate;
        public string addressuszipplusfour;
        public string companywebsite;
        public string description;
        public string details;
        public System.DateTime opened;
        public System.DateTime closed;
        public string rating;
        public string stage;
        public string status;
        public string type;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class address : ewarebase {
        public int addressid;
        [XmlIgnore]
        public bool addressidSpecified;
        public string address1;
        public string address2;
        public string address3;
        public string address4;
        public string address5;
        public string city;
        public string country;
        public string postcode;
        public string state;
        public string uszipplusfour;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class phone : ewarebase {
        public int phoneid;
        public string type;
        public string countrycode;
        public string areacode;
        public string number;
    }
    
    /// <remarks/>
    [XmlType(Namespace=WebService.Ns)]
    public partial class email : ewarebase {
        public string type;
        public string emailaddress;
    }
}
