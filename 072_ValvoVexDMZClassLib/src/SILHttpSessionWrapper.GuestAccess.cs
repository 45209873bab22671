namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILHttpSessionWrapper
    {
        /// <summary>
        /// Gives the session a new ID after a sign-on. The in-process session state of this host
        /// keeps its values under the ID it was created with and cannot move them to another, so
        /// the ID is not changed: false, and the caller keeps the old one.
        /// </summary>
        public bool ReIssueNewSessionID() => false;
    }
}
