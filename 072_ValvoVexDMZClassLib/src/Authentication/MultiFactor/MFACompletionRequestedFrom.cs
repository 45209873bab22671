namespace ValvoVex.DMZ.WebApp.Authentication.MultiFactor
{
    /// <summary>
    /// Where a sign-on asks for its second factor to be completed; it is the sign-on's interface
    /// code, and both pages are the web interface (eInterfaceType.WebUI).
    /// </summary>
    public enum MFACompletionRequestedFrom
    {
        DefaultSignonPage = ValvoVex.DMZ.Contracts.eInterfaceType.WebUI,
        CustomLoginpage = ValvoVex.DMZ.Contracts.eInterfaceType.WebUI
    }
}
