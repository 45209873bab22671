/*
 * Carries one store name to OnStoreList handlers; FireStoreList fills the internal field before
 * raising the event.
 */
using System;

namespace nsoftware.IPWorksSSH
{
    public class CertmgrStoreListEventArgs : EventArgs {
        #pragma warning disable 1591

        public string CertStore { get { return _CertStore; } }

        internal string Charset = null;
        internal string _CertStore = null;

        #pragma warning restore 1591
    }
}
