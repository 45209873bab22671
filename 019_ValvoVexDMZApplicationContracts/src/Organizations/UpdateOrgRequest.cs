namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Every field is optional. A value that is null, empty or only whitespace means "leave
    /// unchanged", so a field can never be cleared through this request.
    /// </summary>
    public class UpdateOrgRequest : OrgRequest
    {
        /// <summary>
        /// Gets or sets the new Organization name.
        /// </summary>
        /// <value>
        /// The new Organization name; otherwise, <c>Null</c>.
        /// </value>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets the new Organizaiton short name.
        /// </summary>
        /// <value>
        /// The new Organization short name; otherwise, <c>Null</c>.
        /// </value>
        public string ShortName { get; set; }
        /// <summary>
        /// Gets or sets the new base URL.
        /// </summary>
        /// <value>
        /// The new Base URL; otherwise, <c>Null</c>.
        /// </value>
        public string BaseUrl { get; set; }
        /// <summary>
        /// Gets or sets the new notes.
        /// </summary>
        /// <value>
        /// The new notes; otherwise, <c>Null</c>.
        /// </value>
        public string Notes { get; set; }
        /// <summary>
        /// Checks to see if should rename the Organization.
        /// </summary>
        /// <returns></returns>
        public bool ShouldRename() => !string.IsNullOrWhiteSpace(Name);
        /// <summary>
        /// Checks to see if we should update the short name
        /// </summary>
        /// <returns></returns>
        public bool ShouldChangeShortName() => !string.IsNullOrWhiteSpace(ShortName);
        /// <summary>
        /// Checks to see if we should change the base URL.
        /// </summary>
        /// <returns></returns>
        public bool ShouldChangeBaseUrl() => !string.IsNullOrWhiteSpace(BaseUrl);
        /// <summary>
        /// Checks to see if we should change notes.
        /// </summary>
        /// <returns></returns>
        public bool ShouldChangeNotes() => !string.IsNullOrWhiteSpace(Notes);
        /// <summary>
        /// Checks to see if we have anything to update.
        /// </summary>
        /// <returns></returns>
        public bool HasFieldsToUpdate() => ShouldRename() || ShouldChangeShortName() || ShouldChangeBaseUrl() || ShouldChangeNotes();
    }
}
