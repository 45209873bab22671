/*
 * Update request for a contact addressed by a string Id, carrying new email and name values.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    public class ContactUpdateRequest : IIdRequest<string>, IRequest
    {
        public string Id { get; set; }

        public string Email { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// True for both null and "", so a caller cannot tell a missing name from a blank one;
        /// EmailIsEmpty follows the same rule.
        /// </summary>
        public bool NameIsEmpty
        {
            get
            {
                return string.IsNullOrEmpty(Name);
            }
        }

        public bool EmailIsEmpty
        {
            get
            {
                return string.IsNullOrEmpty(Email);
            }
        }
    }
}
