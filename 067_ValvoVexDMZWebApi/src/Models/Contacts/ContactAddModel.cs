/*
 * Body for adding a contact; only Email is marked as required in the Swagger schema.
 */
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Contacts
{
    public class ContactAddModel
    {
        public string Name { get; set; }

        [SwaggerRequired]
        public string Email { get; set; }
    }
}
