namespace InvClient.ServiceReference2 {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class Service1Client : System.ServiceModel.ClientBase<InvClient.ServiceReference2.IService1>, InvClient.ServiceReference2.IService1 {
        
        public Service1Client() {
        }
        
        public Service1Client(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public Service1Client(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public Service1Client(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public Service1Client(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public ServerEntities.LicenseContainer DoLicensing(ServerEntities.ClientIdentification ident) {
            return base.Channel.DoLicensing(ident);
        }
        
        public System.Threading.Tasks.Task<ServerEntities.LicenseContainer> DoLicensingAsync(ServerEntities.ClientIdentification ident) {
            return base.Channel.DoLicensingAsync(ident);
        }
        
        public ServerEntities.BookContainer GetBookWithISBN(ServerEntities.ClientIdentification ident, string isbn) {
            return base.Channel.GetBookWithISBN(ident, isbn);
        }
        
        public System.Threading.Tasks.Task<ServerEntities.BookContainer> GetBookWithISBNAsync(ServerEntities.ClientIdentification ident, string isbn) {
            return base.Channel.GetBookWithISBNAsync(ident, isbn);
        }
        
        public ServerEntities.BookContainer GetBookWithISBNTi(ServerEntities.ClientIdentification ident, string isbn, string Title1) {
            return base.Channel.GetBookWithISBNTi(ident, isbn, Title1);
        }
        
        public System.Threading.Tasks.Task<ServerEntities.BookContainer> GetBookWithISBNTiAsync(ServerEntities.ClientIdentification ident, string isbn, string Title1) {
            return base.Channel.GetBookWithISBNTiAsync(ident, isbn, Title1);
        }
        
        public byte[] InfoSRVUni(byte[] ba) {
            return base.Channel.InfoSRVUni(ba);
        }
        
        public System.Threading.Tasks.Task<byte[]> InfoSRVUniAsync(byte[] ba) {
            return base.Channel.InfoSRVUniAsync(ba);
        }
        
        public void GetBookDeleteImage(ServerEntities.BookContainer bc) {
            base.Channel.GetBookDeleteImage(bc);
        }
        
        public System.Threading.Tasks.Task GetBookDeleteImageAsync(ServerEntities.BookContainer bc) {
            return base.Channel.GetBookDeleteImageAsync(bc);
        }
        
        public bool SetUploadFile(ServerEntities.ClientIdentification ident, ServerEntities.FileContainer fc) {
            return base.Channel.SetUploadFile(ident, fc);
        }
        
        public System.Threading.Tasks.Task<bool> SetUploadFileAsync(ServerEntities.ClientIdentification ident, ServerEntities.FileContainer fc) {
            return base.Channel.SetUploadFileAsync(ident, fc);
        }
        
        public bool NewVersionInventoryExists(int myVersion, ServerEntities.ClientIdentification ident) {
            return base.Channel.NewVersionInventoryExists(myVersion, ident);
        }
        
        public System.Threading.Tasks.Task<bool> NewVersionInventoryExistsAsync(int myVersion, ServerEntities.ClientIdentification ident) {
            return base.Channel.NewVersionInventoryExistsAsync(myVersion, ident);
        }
        
        public string[] NewVersionInventoryExistsMSG(int myVersion, ServerEntities.ClientIdentification ident) {
            return base.Channel.NewVersionInventoryExistsMSG(myVersion, ident);
        }
        
        public System.Threading.Tasks.Task<string[]> NewVersionInventoryExistsMSGAsync(int myVersion, ServerEntities.ClientIdentification ident) {
            return base.Channel.NewVersionInventoryExistsMSGAsync(myVersion, ident);
        }
        
        public byte[] NewVersionInventoryExistsMSGb(byte[] ba) {
            return base.Channel.NewVersionInventoryExistsMSGb(ba);
        }
        
        public System.Threading.Tasks.Task<byte[]> NewVersionInventoryExistsMSGbAsync(byte[] ba) {
            return base.Channel.NewVersionInventoryExistsMSGbAsync(ba);
        }
    }
}

namespace InvClient.ServiceReference2 {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="ServiceReference2.IService1")]
    public interface IService1 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/DoLicensing", ReplyAction="http://tempuri.org/IService1/DoLicensingResponse")]
        ServerEntities.LicenseContainer DoLicensing(ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/DoLicensing", ReplyAction="http://tempuri.org/IService1/DoLicensingResponse")]
        System.Threading.Tasks.Task<ServerEntities.LicenseContainer> DoLicensingAsync(ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookWithISBN", ReplyAction="http://tempuri.org/IService1/GetBookWithISBNResponse")]
        ServerEntities.BookContainer GetBookWithISBN(ServerEntities.ClientIdentification ident, string isbn);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookWithISBN", ReplyAction="http://tempuri.org/IService1/GetBookWithISBNResponse")]
        System.Threading.Tasks.Task<ServerEntities.BookContainer> GetBookWithISBNAsync(ServerEntities.ClientIdentification ident, string isbn);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookWithISBNTi", ReplyAction="http://tempuri.org/IService1/GetBookWithISBNTiResponse")]
        ServerEntities.BookContainer GetBookWithISBNTi(ServerEntities.ClientIdentification ident, string isbn, string Title1);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookWithISBNTi", ReplyAction="http://tempuri.org/IService1/GetBookWithISBNTiResponse")]
        System.Threading.Tasks.Task<ServerEntities.BookContainer> GetBookWithISBNTiAsync(ServerEntities.ClientIdentification ident, string isbn, string Title1);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/InfoSRVUni", ReplyAction="http://tempuri.org/IService1/InfoSRVUniResponse")]
        byte[] InfoSRVUni(byte[] ba);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/InfoSRVUni", ReplyAction="http://tempuri.org/IService1/InfoSRVUniResponse")]
        System.Threading.Tasks.Task<byte[]> InfoSRVUniAsync(byte[] ba);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookDeleteImage", ReplyAction="http://tempuri.org/IService1/GetBookDeleteImageResponse")]
        void GetBookDeleteImage(ServerEntities.BookContainer bc);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/GetBookDeleteImage", ReplyAction="http://tempuri.org/IService1/GetBookDeleteImageResponse")]
        System.Threading.Tasks.Task GetBookDeleteImageAsync(ServerEntities.BookContainer bc);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/SetUploadFile", ReplyAction="http://tempuri.org/IService1/SetUploadFileResponse")]
        bool SetUploadFile(ServerEntities.ClientIdentification ident, ServerEntities.FileContainer fc);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/SetUploadFile", ReplyAction="http://tempuri.org/IService1/SetUploadFileResponse")]
        System.Threading.Tasks.Task<bool> SetUploadFileAsync(ServerEntities.ClientIdentification ident, ServerEntities.FileContainer fc);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExists", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsResponse")]
        bool NewVersionInventoryExists(int myVersion, ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExists", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsResponse")]
        System.Threading.Tasks.Task<bool> NewVersionInventoryExistsAsync(int myVersion, ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExistsMSG", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsMSGResponse")]
        string[] NewVersionInventoryExistsMSG(int myVersion, ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExistsMSG", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsMSGResponse")]
        System.Threading.Tasks.Task<string[]> NewVersionInventoryExistsMSGAsync(int myVersion, ServerEntities.ClientIdentification ident);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExistsMSGb", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsMSGbResponse")]
        byte[] NewVersionInventoryExistsMSGb(byte[] ba);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService1/NewVersionInventoryExistsMSGb", ReplyAction="http://tempuri.org/IService1/NewVersionInventoryExistsMSGbResponse")]
        System.Threading.Tasks.Task<byte[]> NewVersionInventoryExistsMSGbAsync(byte[] ba);
    }
}
