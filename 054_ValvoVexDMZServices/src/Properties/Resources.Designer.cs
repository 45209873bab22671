namespace MIDMZHA.Properties {
    /// <summary>
    /// The mail texts of the HA service (Resources.resx). Each message takes {0} node ID,
    /// {1} host name, {2} addresses and {3} the test report.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal Resources() {
        }
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("MIDMZHA.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string resultschanged_message {
            get {
                return ResourceManager.GetString("resultschanged_message", resourceCulture);
            }
        }
        
        internal static string resultschanged_subject {
            get {
                return ResourceManager.GetString("resultschanged_subject", resourceCulture);
            }
        }
        
        internal static string servicesdown_message {
            get {
                return ResourceManager.GetString("servicesdown_message", resourceCulture);
            }
        }
        
        internal static string servicesdown_subject {
            get {
                return ResourceManager.GetString("servicesdown_subject", resourceCulture);
            }
        }
        
        internal static string servicesup_message {
            get {
                return ResourceManager.GetString("servicesup_message", resourceCulture);
            }
        }
        
        internal static string servicesup_subject {
            get {
                return ResourceManager.GetString("servicesup_subject", resourceCulture);
            }
        }
    }
}
