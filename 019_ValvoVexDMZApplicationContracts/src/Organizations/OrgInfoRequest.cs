using System;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Request that supports retrieving information about a given organization
    /// </summary>
    public class OrgInfoRequest : OrgRequest
    {
        /// <summary>
        /// This type has no parameterless constructor, so a serializer has to bind its values
        /// through this constructor.
        /// </summary>
        public OrgInfoRequest(int id, bool includeAllFields) : base(id)
        {
            this.IncludeAllFields = includeAllFields;
        }
        /// <summary>
        /// Gets or sets whether all fields are included.
        /// </summary>
        /// <value>
        /// <c>true</c> if all fields are included; otherwise, <c>false</c>.
        /// </value>
        public Boolean IncludeAllFields { get; set; }
    }
}
