#pragma warning disable 1591

// The RealTime Communications web service's proxy (web reference wsRTC), with the operations and
// the dataset the RTC add-in uses. The default address is the stand-in service (stubs/RTCService);
// the add-in's ServiceURL setting overrides it.
namespace addinCRM.wsRTC {
    using System.Data;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="Service1Soap", Namespace="http://tempuri.org/")]
    public partial class Service1 : SoapHttpClientProtocol {
        
        /// <remarks/>
        public Service1() {
            this.Url = "http://127.0.0.1:21191/Service1.asmx";
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("http://tempuri.org/GetCustomer", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public string GetCustomer(string ddi, string tel) {
            object[] results = this.Invoke("GetCustomer", new object[] {
                        ddi,
                        tel});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        [SoapDocumentMethodAttribute("http://tempuri.org/GetContactsFromSearchString", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public dSet GetContactsFromSearchString(string s) {
            object[] results = this.Invoke("GetContactsFromSearchString", new object[] {
                        s});
            return ((dSet)(results[0]));
        }
    }
    
    /// <summary>The typed dataset the service answers a search with: table PhoneSearch.</summary>
    [System.Serializable()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [XmlRoot("dSet")]
    public partial class dSet : DataSet {
        
        private PhoneSearchDataTable tablePhoneSearch;
        
        public dSet() {
            this.DataSetName = "dSet";
            this.Namespace = "http://tempuri.org/dSet.xsd";
            this.tablePhoneSearch = new PhoneSearchDataTable();
            this.Tables.Add(this.tablePhoneSearch);
        }
        
        public PhoneSearchDataTable PhoneSearch {
            get {
                return this.tablePhoneSearch;
            }
        }
        
        protected override void ReadXmlSerializable(System.Xml.XmlReader reader) {
            this.Clear();
            this.ReadXml(reader);
        }
        
        public class PhoneSearchDataTable : DataTable, System.Collections.IEnumerable {
            
            public PhoneSearchDataTable() : base("PhoneSearch") {
                foreach (string column in new string[] {"Name", "Telephone", "Email", "Town"})
                    this.Columns.Add(column, typeof(string));
            }
            
            public System.Collections.IEnumerator GetEnumerator() {
                return this.Rows.GetEnumerator();
            }
            
            protected override DataTable CreateInstance() {
                return new PhoneSearchDataTable();
            }
            
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) {
                return new PhoneSearchRow(builder);
            }
            
            protected override System.Type GetRowType() {
                return typeof(PhoneSearchRow);
            }
        }
        
        public class PhoneSearchRow : DataRow {
            
            internal PhoneSearchRow(DataRowBuilder rb) : base(rb) {
            }
        }
    }
}
