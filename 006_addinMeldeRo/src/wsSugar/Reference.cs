#pragma warning disable 1591

// SugarCRM's SOAP service's proxy (web reference wsSugar, soap.php, RPC/encoded), with the operations
// and the types the Sugar add-in uses. The add-in sets Url from its url setting ({url}soap.php).
namespace addinMeldeRo.wsSugar {
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="sugarsoapBinding", Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class sugarsoap : SoapHttpClientProtocol {
        
        /// <remarks/>
        public sugarsoap() {
            this.Url = "http://127.0.0.1/soap.php";
        }
        
        /// <remarks/>
        [SoapRpcMethodAttribute("http://www.sugarcrm.com/sugarcrm/login", RequestNamespace="http://www.sugarcrm.com/sugarcrm", ResponseNamespace="http://www.sugarcrm.com/sugarcrm")]
        [return: SoapElementAttribute("return")]
        public set_entry_result login(user_auth user_auth, string application_name) {
            object[] results = this.Invoke("login", new object[] {
                        user_auth,
                        application_name});
            return ((set_entry_result)(results[0]));
        }
        
        /// <remarks/>
        [SoapRpcMethodAttribute("http://www.sugarcrm.com/sugarcrm/logout", RequestNamespace="http://www.sugarcrm.com/sugarcrm", ResponseNamespace="http://www.sugarcrm.com/sugarcrm")]
        [return: SoapElementAttribute("return")]
        public error_value logout(string session) {
            object[] results = this.Invoke("logout", new object[] {
                        session});
            return ((error_value)(results[0]));
        }
        
        /// <remarks/>
        [SoapRpcMethodAttribute("http://www.sugarcrm.com/sugarcrm/get_entry", RequestNamespace="http://www.sugarcrm.com/sugarcrm", ResponseNamespace="http://www.sugarcrm.com/sugarcrm")]
        [return: SoapElementAttribute("return")]
        public get_entry_result get_entry(string session, string module_name, string id, string[] select_fields) {
            object[] results = this.Invoke("get_entry", new object[] {
                        session,
                        module_name,
                        id,
                        select_fields});
            return ((get_entry_result)(results[0]));
        }
        
        /// <remarks/>
        [SoapRpcMethodAttribute("http://www.sugarcrm.com/sugarcrm/get_entry_list", RequestNamespace="http://www.sugarcrm.com/sugarcrm", ResponseNamespace="http://www.sugarcrm.com/sugarcrm")]
        [return: SoapElementAttribute("return")]
        public get_entry_list_result get_entry_list(string session, string module_name, string query, string order_by, int offset, string[] select_fields, int max_results, int deleted) {
            object[] results = this.Invoke("get_entry_list", new object[] {
                        session,
                        module_name,
                        query,
                        order_by,
                        offset,
                        select_fields,
                        max_results,
                        deleted});
            return ((get_entry_list_result)(results[0]));
        }
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class user_auth {
        
        /// <remarks/>
        public string user_name;
        
        /// <remarks/>
        public string password;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class error_value {
        
        /// <remarks/>
        public string number;
        
        /// <remarks/>
        public string description;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class set_entry_result {
        
        /// <remarks/>
        public string id;
        
        /// <remarks/>
        public error_value error;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class name_value {
        
        /// <remarks/>
        public string name;
        
        /// <remarks/>
        public string value;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class entry_value {
        
        /// <remarks/>
        public string id;
        
        /// <remarks/>
        public string module_name;
        
        /// <remarks/>
        public name_value[] name_value_list;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class get_entry_result {
        
        /// <remarks/>
        public entry_value[] entry_list;
        
        /// <remarks/>
        public error_value error;
    }
    
    /// <remarks/>
    [SoapTypeAttribute(Namespace="http://www.sugarcrm.com/sugarcrm")]
    public partial class get_entry_list_result {
        
        /// <remarks/>
        public int result_count;
        
        /// <remarks/>
        public int next_offset;
        
        /// <remarks/>
        public entry_value[] entry_list;
        
        /// <remarks/>
        public error_value error;
    }
}
