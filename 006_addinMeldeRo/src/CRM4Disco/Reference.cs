#pragma warning disable 1591

// The CRM 4.0 discovery service's proxy (web reference CRM4Disco, /MSCRMServices/2007/{AD|SPLA|Passport}/
// CrmDiscoveryService.asmx), with the requests the MSCRM add-in makes: the organizations (their service and
// web addresses), a CRM ticket (IFD/SPLA and Online) and the Passport policy (Online).
namespace addinMeldeRo.CRM4Disco {
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CrmDiscoveryServiceSoap", Namespace=Ns.Disco)]
    public partial class CrmDiscoveryService : SoapHttpClientProtocol {
        
        /// <remarks/>
        [SoapDocumentMethodAttribute(Ns.Disco + "/Execute", RequestNamespace=Ns.Disco, ResponseNamespace=Ns.Disco, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElement("Response")]
        public Response Execute(Request Request) {
            object[] results = this.Invoke("Execute", new object[] {
                        Request});
            return ((Response)(results[0]));
        }
    }
    
    internal static class Ns {
        public const string Disco = "http://schemas.microsoft.com/crm/2007/CrmDiscoveryService";
    }
    
    [XmlInclude(typeof(RetrieveOrganizationsRequest))]
    [XmlInclude(typeof(RetrieveOrganizationRequest))]
    [XmlInclude(typeof(RetrieveCrmTicketRequest))]
    [XmlInclude(typeof(RetrievePolicyRequest))]
    [XmlType(Namespace=Ns.Disco)]
    public abstract partial class Request { }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveOrganizationsRequest : Request {
        public string UserId, Password, PassportTicket;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveOrganizationRequest : Request {
        public string OrganizationName, PassportTicket;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveCrmTicketRequest : Request {
        public string OrganizationName, UserId, Password, PassportTicket;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrievePolicyRequest : Request { }
    
    [XmlInclude(typeof(RetrieveOrganizationsResponse))]
    [XmlInclude(typeof(RetrieveOrganizationResponse))]
    [XmlInclude(typeof(RetrieveCrmTicketResponse))]
    [XmlInclude(typeof(RetrievePolicyResponse))]
    [XmlType(Namespace=Ns.Disco)]
    public abstract partial class Response { }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveOrganizationsResponse : Response {
        [XmlArrayItem(IsNullable=false)]
        public OrganizationDetail[] OrganizationDetails;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveOrganizationResponse : Response {
        public OrganizationDetail OrganizationDetail;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrieveCrmTicketResponse : Response {
        public string CrmTicket;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class RetrievePolicyResponse : Response {
        public string Policy;
    }
    
    [XmlType(Namespace=Ns.Disco)]
    public partial class OrganizationDetail {
        public string OrganizationName, FriendlyName, OrganizationVersion, CrmServiceUrl, WebApplicationUrl;
    }
}
