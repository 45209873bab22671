namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Enum indicating what OS we are
    /// </summary>
    public enum OSCategories
    {
        /// <summary>
        /// Not known--inital state
        /// </summary>
        Unknown,

        /// <summary>
        /// All versions of Win2003
        /// </summary>
        Win2003,

        /// <summary>
        /// All versions of Win2008
        /// </summary>
        Win2008,

        /// <summary>
        /// All versions of Win2008R2
        /// </summary>
        Win2008R2,

        /// <summary>
        /// All versions of Win2012
        /// </summary>
        Win2012
    }
}
