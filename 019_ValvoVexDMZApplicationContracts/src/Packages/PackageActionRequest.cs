namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Adds a free-text Action to the package and mailbox ids it inherits. Its accepted values are
    /// decided by the handler.
    /// </summary>
    public class PackageActionRequest : PackageRequest
    {
        /// <summary>
        /// Gets or sets the action to perform against the specified package.
        /// </summary>
        /// <value>
        /// The action.
        /// </value>
        public string Action { get; set; }
    }
}
