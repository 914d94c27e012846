namespace RegisterCassiniServer.UltiDevCassiniWebServices {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CassiniConfigurationServiceSoap", Namespace="http://UltiDev.com/CassiniConfiguration/")]
    public partial class CassiniConfigurationService : System.Web.Services.Protocols.SoapHttpClientProtocol {
        private System.Threading.SendOrPostCallback GetApplicationUrlOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetApplicationPortOperationCompleted;
        
        private bool useDefaultCredentialsSetExplicitly;

        /// <remarks/>
        public CassiniConfigurationService() {
            this.Url = global::RegisterCassiniServer.Properties.Settings.Default.RegisterCassiniServerDLL_UltiDevCassiniWebServices_CassiniConfigurationService;
            if ((this.IsLocalFileSystemWebService(this.Url) == true)) {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else {
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        public new string Url {
            get {
                return base.Url;
            }
            set {
                if ((((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false)) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }
        
        public new bool UseDefaultCredentials {
            get {
                return base.UseDefaultCredentials;
            }
            set {
                base.UseDefaultCredentials = value;
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        /// <remarks/>
        public event GetApplicationUrlCompletedEventHandler GetApplicationUrlCompleted;
        
        /// <remarks/>
        public event GetApplicationPortCompletedEventHandler GetApplicationPortCompleted;
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://UltiDev.com/CassiniConfiguration/GetApplicationUrl", RequestNamespace="http://UltiDev.com/CassiniConfiguration/", ResponseNamespace="http://UltiDev.com/CassiniConfiguration/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string GetApplicationUrl(System.Guid applicationID) {
            object[] results = this.Invoke("GetApplicationUrl", new object[] {
                        applicationID});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void GetApplicationUrlAsync(System.Guid applicationID) {
            this.GetApplicationUrlAsync(applicationID, null);
        }
        
        /// <remarks/>
        public void GetApplicationUrlAsync(System.Guid applicationID, object userState) {
            if ((this.GetApplicationUrlOperationCompleted == null)) {
                this.GetApplicationUrlOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetApplicationUrlOperationCompleted);
            }
            this.InvokeAsync("GetApplicationUrl", new object[] {
                        applicationID}, this.GetApplicationUrlOperationCompleted, userState);
        }
        
        private void OnGetApplicationUrlOperationCompleted(object arg) {
            if ((this.GetApplicationUrlCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetApplicationUrlCompleted(this, new GetApplicationUrlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://UltiDev.com/CassiniConfiguration/GetApplicationPort", RequestNamespace="http://UltiDev.com/CassiniConfiguration/", ResponseNamespace="http://UltiDev.com/CassiniConfiguration/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int GetApplicationPort(System.Guid applicationID) {
            object[] results = this.Invoke("GetApplicationPort", new object[] {
                        applicationID});
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void GetApplicationPortAsync(System.Guid applicationID) {
            this.GetApplicationPortAsync(applicationID, null);
        }
        
        /// <remarks/>
        public void GetApplicationPortAsync(System.Guid applicationID, object userState) {
            if ((this.GetApplicationPortOperationCompleted == null)) {
                this.GetApplicationPortOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetApplicationPortOperationCompleted);
            }
            this.InvokeAsync("GetApplicationPort", new object[] {
                        applicationID}, this.GetApplicationPortOperationCompleted, userState);
        }
        
        private void OnGetApplicationPortOperationCompleted(object arg) {
            if ((this.GetApplicationPortCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetApplicationPortCompleted(this, new GetApplicationPortCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
        
        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) 
                        || (url == string.Empty))) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024) 
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0))) {
                return true;
            }
            return false;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")]
    public delegate void GetApplicationUrlCompletedEventHandler(object sender, GetApplicationUrlCompletedEventArgs e);
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetApplicationUrlCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetApplicationUrlCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public string Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")]
    public delegate void GetApplicationPortCompletedEventHandler(object sender, GetApplicationPortCompletedEventArgs e);
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetApplicationPortCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetApplicationPortCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }
}
