namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Checks the "DisableEncryption" setting. Encryption may be switched off only by a value that
    /// was derived from the organisation key; that derivation is one of the product's hidden
    /// secrets and is not part of this tree, so no value is ever verified and encryption stays on.
    /// </summary>
    public static class DisEnc
    {
        /// <summary>
        /// True when the value is a verified switch-off value for the organisation key. No value
        /// can be verified here: the answer is always false.
        /// </summary>
        public static bool CheckDisEncValue(string orgKey, string value)
        {
            return false;
        }
    }
}
