/*
 * Request body for creating a public link to a file, adding nothing to the shared link fields.
 */
namespace ValvoVex.DMZ.WebApi.Models.PublicLinks
{
    public class CreateFilePublicLinkModel: CreatePublicLinkModel
    {
    }
}
