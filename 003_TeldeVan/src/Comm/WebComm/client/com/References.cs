#pragma warning disable 1591

namespace TeldeVan.Comm.WebComm.client.com {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void PingCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestXMLHashCodeCompletedEventHandler(object sender, RequestXMLHashCodeCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestVendorCompletedEventHandler(object sender, RequestVendorCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestJobV2CompletedEventHandler(object sender, RequestJobV2CompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestEZPCBQuoteVerCompletedEventHandler(object sender, RequestEZPCBQuoteVerCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestCurrentRuleSetsV2CompletedEventHandler(object sender, RequestCurrentRuleSetsV2CompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestQuoteCompletedEventHandler(object sender, RequestQuoteCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void PostEventCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void RequestRuleSetXMLCompletedEventHandler(object sender, RequestRuleSetXMLCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void IsBetaCompletedEventHandler(object sender, IsBetaCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void IsEZQMFGCompletedEventHandler(object sender, IsEZQMFGCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void IsVendorLockCodeCompletedEventHandler(object sender, IsVendorLockCodeCompletedEventArgs e);

    /// <summary>Client of the ClientServices web service (its URL from the settings).</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ClientServicesSoap", Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class ClientServices : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private RequestHeader requestHeaderValueField;
        
        public ClientServices() {
            this.Url = global::TeldeVan.Comm.WebComm.Properties.Settings.Default.TeldeVan_Comm_WebComm_client_com_ClientServices;
        }
        
        public RequestHeader RequestHeaderValue {
            get {
                return this.requestHeaderValueField;
            }
            set {
                this.requestHeaderValueField = value;
            }
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestJobV2", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public JobData RequestJobV2(UserData user) {
            object[] results = this.Invoke("RequestJobV2", new object[] {user});
            return ((JobData)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestVendor", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public VendorData RequestVendor(string vendorID) {
            object[] results = this.Invoke("RequestVendor", new object[] {vendorID});
            return ((VendorData)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestCurrentRuleSetsV2", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public RuleSetData[] RequestCurrentRuleSetsV2() {
            object[] results = this.Invoke("RequestCurrentRuleSetsV2", new object[] {});
            return ((RuleSetData[])(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestRuleSetXML", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string RequestRuleSetXML(string ruleSetID) {
            object[] results = this.Invoke("RequestRuleSetXML", new object[] {ruleSetID});
            return ((string)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestXMLHashCode", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public XMLHashData RequestXMLHashCode(string ruleSetID) {
            object[] results = this.Invoke("RequestXMLHashCode", new object[] {ruleSetID});
            return ((XMLHashData)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestQuote", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string RequestQuote(string jobNumber, string xmlQuoteParams) {
            object[] results = this.Invoke("RequestQuote", new object[] {jobNumber, xmlQuoteParams});
            return ((string)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/PostEvent", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void PostEvent(string userID, string[] msgs, string sendEmail) {
            this.Invoke("PostEvent", new object[] {userID, msgs, sendEmail});
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/IsBeta", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool IsBeta() {
            object[] results = this.Invoke("IsBeta", new object[] {});
            return ((bool)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/IsVendorLockCode", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool IsVendorLockCode(string lockingCode, out string status) {
            object[] results = this.Invoke("IsVendorLockCode", new object[] {lockingCode});
            status = ((string)(results[1]));
            return ((bool)(results[0]));
        }
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/IsEZQMFG", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool IsEZQMFG(string ruleSetID) {
            object[] results = this.Invoke("IsEZQMFG", new object[] {ruleSetID});
            return ((bool)(results[0]));
        }
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/RequestEZPCBQuoteVer", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public EZPCBVerData RequestEZPCBQuoteVer(string verVMEZ) {
            object[] results = this.Invoke("RequestEZPCBQuoteVer", new object[] {verVMEZ});
            return ((EZPCBVerData)(results[0]));
        }
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/ClientServices/Ping", RequestNamespace="http://www.TeldeVan.com/WebServices/ClientServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/ClientServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void Ping() {
            this.Invoke("Ping", new object[] {});
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices", IsNullable=false)]
    public partial class RequestHeader : System.Web.Services.Protocols.SoapHeader {
        public string userName;
        public string password;
        public string token;
        public string tokenLen;
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class UserData {
        public string UserID { get; set; }
        public string JobName { get; set; }
        public string VendorRuleSetID { get; set; }
        public string DllVersion { get; set; }
        public string JobFileHashCode { get; set; }
        public string JobFileHashCodeLen { get; set; }
        public string JobParameters { get; set; }
        public string JobRev { get; set; }
        public string JobFileName { get; set; }
        public string QuoteParameters { get; set; }
        public string UserCatagory { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class JobData {
        public string JobNumber { get; set; }
        public string SymmetricKey { get; set; }
        public string SymmetricKeyLen { get; set; }
        public string SymmetricIV { get; set; }
        public string SymmetricIVLen { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class VendorData {
        public string VendName { get; set; }
        public string VendOrderSite { get; set; }
        public string VendDataSite { get; set; }
        public string VendQuoteSite { get; set; }
        public string VendSymKey { get; set; }
        public string VendSymKeyLen { get; set; }
        public string VendSymIV { get; set; }
        public string VendSymIVLen { get; set; }
        public string VendHashKey { get; set; }
        public string VendHashKeyLen { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class RuleSetData {
        public string RuleSetID { get; set; }
        public string VendorID { get; set; }
        public string VendorName { get; set; }
        public string RuleSetType { get; set; }
        public string RuleSetName { get; set; }
        public string MinDLLReq { get; set; }
        public string GeographicRegion { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class XMLHashData {
        public string XMLHashCode { get; set; }
        public string XMLHashCodeLen { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/ClientServices")]
    public partial class EZPCBVerData {
        public string EZPCBVersion { get; set; }
        public string EZPCBFilename { get; set; }
    }

    /// <summary>The results of one asynchronous call, shared by the *CompletedEventArgs classes.</summary>
    public abstract class CompletedEventArgs<T> : System.ComponentModel.AsyncCompletedEventArgs {
        
        protected readonly object[] results;
        
        protected CompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public T Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((T)(this.results[0]));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestXMLHashCodeCompletedEventArgs : CompletedEventArgs<XMLHashData> {
        internal RequestXMLHashCodeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestVendorCompletedEventArgs : CompletedEventArgs<VendorData> {
        internal RequestVendorCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestJobV2CompletedEventArgs : CompletedEventArgs<JobData> {
        internal RequestJobV2CompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestEZPCBQuoteVerCompletedEventArgs : CompletedEventArgs<EZPCBVerData> {
        internal RequestEZPCBQuoteVerCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestCurrentRuleSetsV2CompletedEventArgs : CompletedEventArgs<RuleSetData[]> {
        internal RequestCurrentRuleSetsV2CompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestQuoteCompletedEventArgs : CompletedEventArgs<string> {
        internal RequestQuoteCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class RequestRuleSetXMLCompletedEventArgs : CompletedEventArgs<string> {
        internal RequestRuleSetXMLCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class IsBetaCompletedEventArgs : CompletedEventArgs<bool> {
        internal IsBetaCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class IsEZQMFGCompletedEventArgs : CompletedEventArgs<bool> {
        internal IsEZQMFGCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public partial class IsVendorLockCodeCompletedEventArgs : CompletedEventArgs<bool> {
        internal IsVendorLockCodeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState) { }
        
        public string status {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[1]));
            }
        }
    }
}

#pragma warning restore 1591
