namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Simple enum to declare sort order for BaseSortedList
    /// </summary>
    public enum SILSortOrder
    {
        /// <summary>
        /// List ordered from low to high.
        /// </summary>
        Ascending,

        /// <summary>
        /// List ordered from high to low.
        /// </summary>
        Descending
    }
}
