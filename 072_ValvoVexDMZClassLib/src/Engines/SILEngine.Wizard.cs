namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The upload/download wizard as the pages describe it to their templates.</summary>
    public partial class SILEngine
    {
        /// <summary>Which wizards the server offers: &lt;Wizard&gt; with Java, ActiveX and JS (1 or 0) and the oldest version accepted.</summary>
        public string GetWizardXML()
        {
            SILUtility u = m_globs.objUtility;
            return SILUtility.MakeTag("Wizard",
                SILUtility.MakeTag("Java", SILUtility.BoolToStr(u.WizardAvailableJava)),
                SILUtility.MakeTag("ActiveX", SILUtility.BoolToStr(u.WizardAvailableActiveX)),
                SILUtility.MakeTag("JS", SILUtility.BoolToStr(u.WizardAvailableJS)),
                SILUtility.MakeTag("MinVersion", m_globs.MinWizVersion));
        }

        /// <summary>&lt;JSWizardEnabled&gt;: 1 when the JavaScript wizard is offered.</summary>
        public string GetJSWizardEnabledXML() => SILUtility.MakeTag("JSWizardEnabled", SILUtility.BoolToStr(m_globs.objUtility.WizardAvailableJS));

        /// <summary>&lt;ActiveXWizardEnabled&gt;: 1 when the ActiveX wizard is offered.</summary>
        public string GetActiveXWizardEnabledXml() => SILUtility.MakeTag("ActiveXWizardEnabled", SILUtility.BoolToStr(m_globs.objUtility.WizardAvailableActiveX));

        /// <summary>
        /// &lt;WizardStatus&gt;: whether any wizard is in use for this browser (none when it turned the
        /// wizard off), for uploads and/or downloads as the page asks.
        /// </summary>
        public string GetWizardStatusXML(bool forUpload, bool forDownload)
        {
            SILUtility u = m_globs.objUtility;
            bool any = u.WizardAvailableJava || u.WizardAvailableActiveX || u.WizardAvailableJS;
            return SILUtility.MakeTag("WizardStatus",
                SILUtility.MakeTag("NoWiz", m_globs.NoWiz),
                SILUtility.MakeTag("WizardInUse", SILUtility.BoolToStr(any)),
                SILUtility.MakeTag("ForUpload", SILUtility.BoolToStr(any && forUpload)),
                SILUtility.MakeTag("ForDownload", SILUtility.BoolToStr(any && forDownload)));
        }
    }
}
