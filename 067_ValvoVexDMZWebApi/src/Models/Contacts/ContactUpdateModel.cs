/*
 * Patch body for a contact holding name and email, with patch handling inherited from
 * PatchModelBase.
 */
namespace ValvoVex.DMZ.WebApi.Models.Contacts
{
    public class ContactUpdateModel : PatchModelBase
    {
        public string Name { get; set; }
        public string Email { get; set; }
    }
}
