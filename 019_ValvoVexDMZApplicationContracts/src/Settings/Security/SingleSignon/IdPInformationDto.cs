/*
 * Identity provider summary: Id, display name, entity id, enabled flag and a link string.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.SingleSignon
{
    public class IdPInformationDto
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string EntityId { get; set; }
        public bool Enabled { get; set; }
        public string Link { get; set; }
    }

}
