/*
 * A contact as returned by the API, with name, email, an identifier and its recipient type.
 */
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;

namespace ValvoVex.DMZ.WebApi.Models.Contacts
{
    public class ContactModel
    {
        public string Name { get; set; }
        public string Email { get; set; }
        public string Identifier { get; set; }
        public RecipientType Type { get; set; }
    }
}
