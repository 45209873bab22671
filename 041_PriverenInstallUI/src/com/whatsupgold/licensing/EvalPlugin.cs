// The plugin evaluation web service's client (an ASMX proxy that the tree lacks). The service
// itself cannot be had, so this client refuses every request as an unreachable service would.
namespace Priveren.InstallUI.com.whatsupgold.licensing {
    public class PluginRequest {
        public string SerialNumber { get; set; }

        public int ReleaseNumber { get; set; }

        public string PluginName { get; set; }

        public int BuildNumber { get; set; }
    }

    public class PluginResponse {
        public bool Success { get; set; }

        public int ErrorCode { get; set; }
    }

    public class RequestPluginCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private readonly object[] results;

        internal RequestPluginCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState) {
            this.results = results;
        }

        public PluginResponse Result {
            get {
                this.RaiseExceptionIfNecessary();
                return (PluginResponse)this.results[0];
            }
        }
    }

    [System.Web.Services.WebServiceBindingAttribute(Name="EvalPluginSoap", Namespace="http://eval.vendor.example/")]
    public class EvalPlugin : System.Web.Services.Protocols.SoapHttpClientProtocol {
        public PluginResponse RequestPlugin(PluginRequest request) {
            throw new System.Net.WebException("The plugin evaluation licence service is not available.", System.Net.WebExceptionStatus.ConnectFailure);
        }
    }
}
