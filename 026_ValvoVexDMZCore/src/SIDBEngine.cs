namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Possible DB connections we know about
    /// </summary>
    public enum SIDBEngine
    {
        /// <summary>
        /// Not known--inital state
        /// </summary>
        Unknown,

        /// <summary>
        /// Know it's MySQL
        /// </summary>
        MySQL,
        
        /// <summary>
        /// Know it's VistaDB
        /// </summary>
        VistaDB,
        
        /// <summary>
        /// Know it's SQLServer
        /// </summary>
        SQLServer
    }
}
