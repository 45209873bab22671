namespace Priveren.InstallUI.com.whatsupgold.licensing {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")]
    public delegate void RequestPluginCompletedEventHandler(object sender, RequestPluginCompletedEventArgs e);
}


namespace Priveren.InstallUI.LicenseService {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://eval.vendor.example/ProductEvalService", ConfigurationName="LicenseService.ILicenseRequest")]
    public interface ILicenseRequest {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://eval.vendor.example/ProductEvalService/ILicenseRequest/GetEvalLicen" +
            "se", ReplyAction="http://eval.vendor.example/ProductEvalService/ILicenseRequest/GetEvalLicen" +
            "seResponse")]
        Priveren.InstallUI.LicenseService.EvaluationResponse GetEvalLicense(Priveren.InstallUI.LicenseService.EvaluationRequest value);
    }
}
