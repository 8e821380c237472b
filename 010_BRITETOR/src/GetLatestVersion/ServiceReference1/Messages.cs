namespace GetLatestVersion.ServiceReference1 {
    using System.Runtime.Serialization;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class GetLatestVersionForRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetLatestVersionFor", Namespace="http://www.TeldeVan.com/WebServices/ProductVersions", Order=0)]
        public GetLatestVersion.ServiceReference1.GetLatestVersionForRequestBody Body;
        
        public GetLatestVersionForRequest() {
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class GetLatestVersionForResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetLatestVersionForResponse", Namespace="http://www.TeldeVan.com/WebServices/ProductVersions", Order=0)]
        public GetLatestVersion.ServiceReference1.GetLatestVersionForResponseBody Body;
        
        public GetLatestVersionForResponse() {
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.TeldeVan.com/WebServices/ProductVersions")]
    public partial class GetLatestVersionForResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public string GetLatestVersionForResult;
        
        public GetLatestVersionForResponseBody() {
        }
    }
}
