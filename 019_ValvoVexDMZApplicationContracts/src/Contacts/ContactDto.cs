using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;

namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    /// <summary>
    /// A contact for recipients. How Identifier is formed depends on Type.
    /// </summary>
    public class ContactDto
    {
        /// <summary>
        /// Name of contact
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Email of contact
        /// </summary>
        public string Email { get; set; }

        /// <summary>
        /// Identifier of a contact. Will vary based on contact type
        /// </summary>
        public string Identifier { get; set; }
        
        /// <summary>
        /// Type of contact
        /// </summary>
        public RecipientType Type { get; set; }
    }
}
