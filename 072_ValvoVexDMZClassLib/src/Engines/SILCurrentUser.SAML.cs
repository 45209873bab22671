namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILCurrentUser
    {
        /// <summary>Acts as the automation user of the organization (as the SAML logout handlers call it).</summary>
        public void ActAsAutomation(int instId, bool reserved) => ActAsAutomation(instId);
    }
}
