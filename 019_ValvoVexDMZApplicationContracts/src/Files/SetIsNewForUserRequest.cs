namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Sets or clears the "new" mark of a file for one user.
    /// </summary>
    public class SetIsNewForUserRequest : FileRequest
    {
        public SetIsNewForUserRequest()
        {
        }

        public SetIsNewForUserRequest(string id)
            : base(id)
        {
        }

        /// <summary>
        /// Gets or sets the user identifier.
        /// </summary>
        /// <value>The user identifier.</value>
        public string UserId { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        /// <value><c>true</c> if this instance is new; otherwise, <c>false</c>.</value>
        public bool IsNew { get; set; }
    }
}
