namespace TeldeVan.Comm.WebFile.WebFileServices {
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void PingCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void ListFilesCompletedEventHandler(object sender, ListFilesCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void GetFileCompletedEventHandler(object sender, GetFileCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void GetFileSizeCompletedEventHandler(object sender, GetFileSizeCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void GetMaxRequestLengthCompletedEventHandler(object sender, GetMaxRequestLengthCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void PutFileCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void DeleteFileCompletedEventHandler(object sender, DeleteFileCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    public delegate void CheckFileHashCompletedEventHandler(object sender, CheckFileHashCompletedEventArgs e);
    
    
    /// <summary>Client of the FileServices web service: the operations WebFileTransfer calls.</summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="FileServicesSoap", Namespace="http://www.TeldeVan.com/WebServices/FileServices")]
    public partial class FileServices : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private RequestHeader requestHeaderValueField;
        
        public FileServices() {
            this.Url = global::TeldeVan.Comm.WebFile.Properties.Settings.Default.TeldeVanCommWebFile_WebFileServices_FileServices;
        }
        
        public RequestHeader RequestHeaderValue {
            get {
                return this.requestHeaderValueField;
            }
            set {
                this.requestHeaderValueField = value;
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/Ping", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void Ping() {
            this.Invoke("Ping", new object[0]);
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/GetMaxRequestLength", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public long GetMaxRequestLength() {
            object[] results = this.Invoke("GetMaxRequestLength", new object[0]);
            return ((long)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/GetFileSize", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public long GetFileSize(string fileName) {
            object[] results = this.Invoke("GetFileSize", new object[] {
                        fileName});
            return ((long)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/GetFile", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")]
        public byte[] GetFile(string fileName, long offset, int bufferSize) {
            object[] results = this.Invoke("GetFile", new object[] {
                        fileName,
                        offset,
                        bufferSize});
            return ((byte[])(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/PutFile", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void PutFile(string fileName, [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")] byte[] buffer, long offset) {
            this.Invoke("PutFile", new object[] {
                        fileName,
                        buffer,
                        offset});
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/ListFiles", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public WebFileData[] ListFiles(string dir) {
            object[] results = this.Invoke("ListFiles", new object[] {
                        dir});
            return ((WebFileData[])(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/DeleteFile", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool DeleteFile(string fileName) {
            object[] results = this.Invoke("DeleteFile", new object[] {
                        fileName});
            return ((bool)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("RequestHeaderValue", Direction=System.Web.Services.Protocols.SoapHeaderDirection.InOut)]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.TeldeVan.com/WebServices/FileServices/CheckFileHash", RequestNamespace="http://www.TeldeVan.com/WebServices/FileServices", ResponseNamespace="http://www.TeldeVan.com/WebServices/FileServices", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string CheckFileHash(string fileName) {
            object[] results = this.Invoke("CheckFileHash", new object[] {
                        fileName});
            return ((string)(results[0]));
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/FileServices")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.TeldeVan.com/WebServices/FileServices", IsNullable=false)]
    public partial class RequestHeader : System.Web.Services.Protocols.SoapHeader {
        
        public string userName;
        
        public string password;
        
        public string token;
        
        public string tokenLen;
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34209")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.TeldeVan.com/WebServices/FileServices")]
    public partial class WebFileData {
        
        public string filename;
        
        public string filesize;
        
        public string accessdate;
    }

    
    /// <summary>The result of an operation's completed event (shared by the *CompletedEventArgs below).</summary>
    public abstract class CompletedEventArgs<T> : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal CompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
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
    
    public partial class ListFilesCompletedEventArgs : CompletedEventArgs<WebFileData[]> {
        internal ListFilesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
    
    public partial class GetFileCompletedEventArgs : CompletedEventArgs<byte[]> {
        internal GetFileCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
    
    public partial class GetFileSizeCompletedEventArgs : CompletedEventArgs<long> {
        internal GetFileSizeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
    
    public partial class GetMaxRequestLengthCompletedEventArgs : CompletedEventArgs<long> {
        internal GetMaxRequestLengthCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
    
    public partial class DeleteFileCompletedEventArgs : CompletedEventArgs<bool> {
        internal DeleteFileCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
    
    public partial class CheckFileHashCompletedEventArgs : CompletedEventArgs<string> {
        internal CheckFileHashCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(results, exception, cancelled, userState) { }
    }
}
