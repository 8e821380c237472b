namespace GetLatestVersion.ServiceReference1 {
    using System.Runtime.Serialization;
    using System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.TeldeVan.com/WebServices/ProductVersions", ConfigurationName="ServiceReference1.BRITETORProductVersionsSoap")]
    public interface BRITETORProductVersionsSoap {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.TeldeVan.com/WebServices/ProductVersions/GetLatestVersionFor", ReplyAction="*")]
        GetLatestVersion.ServiceReference1.GetLatestVersionForResponse GetLatestVersionFor(GetLatestVersion.ServiceReference1.GetLatestVersionForRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.TeldeVan.com/WebServices/ProductVersions/GetLatestVersionFor", ReplyAction="*")]
        System.Threading.Tasks.Task<GetLatestVersion.ServiceReference1.GetLatestVersionForResponse> GetLatestVersionForAsync(GetLatestVersion.ServiceReference1.GetLatestVersionForRequest request);
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.TeldeVan.com/WebServices/ProductVersions")]
    public class GetLatestVersionForRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public int product;
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public int prodType;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=2)]
        public string userID;
        
        public GetLatestVersionForRequestBody() {
        }
        
        public GetLatestVersionForRequestBody(int product, int prodType, string userID) {
            this.product = product;
            this.prodType = prodType;
            this.userID = userID;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class BRITETORProductVersionsSoapClient : System.ServiceModel.ClientBase<GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap>, GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap {
        
        public BRITETORProductVersionsSoapClient() {
        }
        
        public BRITETORProductVersionsSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public BRITETORProductVersionsSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public BRITETORProductVersionsSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public BRITETORProductVersionsSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetLatestVersion.ServiceReference1.GetLatestVersionForResponse GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap.GetLatestVersionFor(GetLatestVersion.ServiceReference1.GetLatestVersionForRequest request) {
            return base.Channel.GetLatestVersionFor(request);
        }
        
        public string GetLatestVersionFor(int product, int prodType, string userID) {
            GetLatestVersion.ServiceReference1.GetLatestVersionForRequest inValue = new GetLatestVersion.ServiceReference1.GetLatestVersionForRequest();
            inValue.Body = new GetLatestVersion.ServiceReference1.GetLatestVersionForRequestBody();
            inValue.Body.product = product;
            inValue.Body.prodType = prodType;
            inValue.Body.userID = userID;
            GetLatestVersion.ServiceReference1.GetLatestVersionForResponse retVal = ((GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap)(this)).GetLatestVersionFor(inValue);
            return retVal.Body.GetLatestVersionForResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<GetLatestVersion.ServiceReference1.GetLatestVersionForResponse> GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap.GetLatestVersionForAsync(GetLatestVersion.ServiceReference1.GetLatestVersionForRequest request) {
            return base.Channel.GetLatestVersionForAsync(request);
        }
        
        public System.Threading.Tasks.Task<GetLatestVersion.ServiceReference1.GetLatestVersionForResponse> GetLatestVersionForAsync(int product, int prodType, string userID) {
            GetLatestVersion.ServiceReference1.GetLatestVersionForRequest inValue = new GetLatestVersion.ServiceReference1.GetLatestVersionForRequest();
            inValue.Body = new GetLatestVersion.ServiceReference1.GetLatestVersionForRequestBody();
            inValue.Body.product = product;
            inValue.Body.prodType = prodType;
            inValue.Body.userID = userID;
            return ((GetLatestVersion.ServiceReference1.BRITETORProductVersionsSoap)(this)).GetLatestVersionForAsync(inValue);
        }
    }
}
