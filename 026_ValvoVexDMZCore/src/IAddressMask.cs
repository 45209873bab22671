namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Indicates this object does IP matching
    /// </summary>
    public interface IAddressMask
    {
        /// <summary>
        /// Determine of this IP is accepted by this object
        /// </summary>
        /// <param name="Address">IP to test</param>
        /// <returns>True if IP/mask match</returns>
        bool IsMatch(string Address);
    }
}
