/*
 * Name and link string for a single identity provider entry.
 */
namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.SingleSignon
{
    public class PublicIdPInformationModel
    {
        public string Name { get; set; }
        public string Link { get; set;}
    }
}
