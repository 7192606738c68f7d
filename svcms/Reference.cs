namespace sv_cms {
    using System.Diagnostics;
    using System.ServiceModel;
    using System;


    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetImageByteArrayWithResize", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class GetImageByteArrayWithResizeRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public string file_path;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public int width_max;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=2)]
        public int height_max;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=3)]
        public bool isPadX;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=4)]
        public bool isPadY;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=5)]
        public string img_ext;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=6)]
        public int img_width;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=7)]
        public int img_height;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=8)]
        public string err_msg;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=9)]
        public string web_color;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=10)]
        public bool isCrop;
        
        public GetImageByteArrayWithResizeRequest() {
        }
        
        public GetImageByteArrayWithResizeRequest(string file_path, int width_max, int height_max, bool isPadX, bool isPadY, string img_ext, int img_width, int img_height, string err_msg, string web_color, bool isCrop) {
            this.file_path = file_path;
            this.width_max = width_max;
            this.height_max = height_max;
            this.isPadX = isPadX;
            this.isPadY = isPadY;
            this.img_ext = img_ext;
            this.img_width = img_width;
            this.img_height = img_height;
            this.err_msg = err_msg;
            this.web_color = web_color;
            this.isCrop = isCrop;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetImageByteArrayWithResizeResponse", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class GetImageByteArrayWithResizeResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public byte[] GetImageByteArrayWithResizeResult;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public int img_width;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=2)]
        public int img_height;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=3)]
        public string err_msg;
        
        public GetImageByteArrayWithResizeResponse() {
        }
        
        public GetImageByteArrayWithResizeResponse(byte[] GetImageByteArrayWithResizeResult, int img_width, int img_height, string err_msg) {
            this.GetImageByteArrayWithResizeResult = GetImageByteArrayWithResizeResult;
            this.img_width = img_width;
            this.img_height = img_height;
            this.err_msg = err_msg;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetByteArray", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class GetByteArrayRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public string file_path;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public string err_msg;
        
        public GetByteArrayRequest() {
        }
        
        public GetByteArrayRequest(string file_path, string err_msg) {
            this.file_path = file_path;
            this.err_msg = err_msg;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetByteArrayResponse", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class GetByteArrayResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public byte[] GetByteArrayResult;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public string err_msg;
        
        public GetByteArrayResponse() {
        }
        
        public GetByteArrayResponse(byte[] GetByteArrayResult, string err_msg) {
            this.GetByteArrayResult = GetByteArrayResult;
            this.err_msg = err_msg;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="DeliverContent", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class DeliverContentRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public System.Nullable<int> box_id;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public System.Nullable<int> isDeploy;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=2)]
        public string err_msg;
        
        public DeliverContentRequest() {
        }
        
        public DeliverContentRequest(System.Nullable<int> box_id, System.Nullable<int> isDeploy, string err_msg) {
            this.box_id = box_id;
            this.isDeploy = isDeploy;
            this.err_msg = err_msg;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="DeliverContentResponse", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class DeliverContentResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public BXMCSDBLayer.sp_content_deliveryResult[] DeliverContentResult;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=1)]
        public string err_msg;
        
        public DeliverContentResponse() {
        }
        
        public DeliverContentResponse(BXMCSDBLayer.sp_content_deliveryResult[] DeliverContentResult, string err_msg) {
            this.DeliverContentResult = DeliverContentResult;
            this.err_msg = err_msg;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="sv_cms.Icms")]
    public interface Icms {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/GetImageByteArrayWithResize", ReplyAction="http://tempuri.org/Icms/GetImageByteArrayWithResizeResponse")]
        GetImageByteArrayWithResizeResponse GetImageByteArrayWithResize(GetImageByteArrayWithResizeRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/GetImageByteArrayWithResize", ReplyAction="http://tempuri.org/Icms/GetImageByteArrayWithResizeResponse")]
        System.Threading.Tasks.Task<GetImageByteArrayWithResizeResponse> GetImageByteArrayWithResizeAsync(GetImageByteArrayWithResizeRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/GetByteArray", ReplyAction="http://tempuri.org/Icms/GetByteArrayResponse")]
        GetByteArrayResponse GetByteArray(GetByteArrayRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/GetByteArray", ReplyAction="http://tempuri.org/Icms/GetByteArrayResponse")]
        System.Threading.Tasks.Task<GetByteArrayResponse> GetByteArrayAsync(GetByteArrayRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/DeliverContent", ReplyAction="http://tempuri.org/Icms/DeliverContentResponse")]
        DeliverContentResponse DeliverContent(DeliverContentRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Icms/DeliverContent", ReplyAction="http://tempuri.org/Icms/DeliverContentResponse")]
        System.Threading.Tasks.Task<DeliverContentResponse> DeliverContentAsync(DeliverContentRequest request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class IcmsClient : System.ServiceModel.ClientBase<Icms>, Icms {
        
        public IcmsClient() {
        }
        
        public IcmsClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public IcmsClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IcmsClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IcmsClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetImageByteArrayWithResizeResponse Icms.GetImageByteArrayWithResize(GetImageByteArrayWithResizeRequest request) {
            return base.Channel.GetImageByteArrayWithResize(request);
        }
        
        public byte[] GetImageByteArrayWithResize(string file_path, int width_max, int height_max, bool isPadX, bool isPadY, string img_ext, ref int img_width, ref int img_height, ref string err_msg, string web_color, bool isCrop) {
            GetImageByteArrayWithResizeRequest inValue = new GetImageByteArrayWithResizeRequest();
            inValue.file_path = file_path;
            inValue.width_max = width_max;
            inValue.height_max = height_max;
            inValue.isPadX = isPadX;
            inValue.isPadY = isPadY;
            inValue.img_ext = img_ext;
            inValue.img_width = img_width;
            inValue.img_height = img_height;
            inValue.err_msg = err_msg;
            inValue.web_color = web_color;
            inValue.isCrop = isCrop;
            GetImageByteArrayWithResizeResponse retVal = ((Icms)(this)).GetImageByteArrayWithResize(inValue);
            img_width = retVal.img_width;
            img_height = retVal.img_height;
            err_msg = retVal.err_msg;
            return retVal.GetImageByteArrayWithResizeResult;
        }
        
        public System.Threading.Tasks.Task<GetImageByteArrayWithResizeResponse> GetImageByteArrayWithResizeAsync(GetImageByteArrayWithResizeRequest request) {
            return base.Channel.GetImageByteArrayWithResizeAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        GetByteArrayResponse Icms.GetByteArray(GetByteArrayRequest request) {
            return base.Channel.GetByteArray(request);
        }
        
        public byte[] GetByteArray(string file_path, ref string err_msg) {
            GetByteArrayRequest inValue = new GetByteArrayRequest();
            inValue.file_path = file_path;
            inValue.err_msg = err_msg;
            GetByteArrayResponse retVal = ((Icms)(this)).GetByteArray(inValue);
            err_msg = retVal.err_msg;
            return retVal.GetByteArrayResult;
        }
        
        public System.Threading.Tasks.Task<GetByteArrayResponse> GetByteArrayAsync(GetByteArrayRequest request) {
            return base.Channel.GetByteArrayAsync(request);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        DeliverContentResponse Icms.DeliverContent(DeliverContentRequest request) {
            return base.Channel.DeliverContent(request);
        }
        
        public BXMCSDBLayer.sp_content_deliveryResult[] DeliverContent(System.Nullable<int> box_id, System.Nullable<int> isDeploy, ref string err_msg) {
            DeliverContentRequest inValue = new DeliverContentRequest();
            inValue.box_id = box_id;
            inValue.isDeploy = isDeploy;
            inValue.err_msg = err_msg;
            DeliverContentResponse retVal = ((Icms)(this)).DeliverContent(inValue);
            err_msg = retVal.err_msg;
            return retVal.DeliverContentResult;
        }
        
        public System.Threading.Tasks.Task<DeliverContentResponse> DeliverContentAsync(DeliverContentRequest request) {
            return base.Channel.DeliverContentAsync(request);
        }
    }
}
