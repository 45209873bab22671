// The evaluation licence WCF service's client and data contracts (generated code that the tree
// lacks). The service itself cannot be had, so the client refuses every request as an unreachable
// endpoint would.
namespace Priveren.InstallUI.LicenseService {
    [System.Runtime.Serialization.DataContractAttribute(Name="EvaluationRequest", Namespace="http://eval.vendor.example/ProductEvalService")]
    public class EvaluationRequest {
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Session { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TrackingId { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OfferingNumber { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public int ReleaseNumber { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VersionString { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FirstName { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LastName { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Email { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Phone { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Company { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CountryCode { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string StateOrProvince { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ResellerType { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NumberOfDevices { get; set; }
    }

    [System.Runtime.Serialization.DataContractAttribute(Name="EvaluationResponse", Namespace="http://eval.vendor.example/ProductEvalService")]
    public class EvaluationResponse {
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SerialNumber { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string UAP { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsExpired { get; set; }
    }

    public class LicenseRequestClient : System.ServiceModel.ClientBase<ILicenseRequest>, ILicenseRequest {
        public LicenseRequestClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) :
                base(binding, remoteAddress) {
        }

        public EvaluationResponse GetEvalLicense(EvaluationRequest value) {
            throw new System.ServiceModel.EndpointNotFoundException("The evaluation licence service at " + this.Endpoint.Address + " is not available.");
        }
    }
}
