/*
 * Request naming an organization by OrgId, set through the base constructor, along with its
 * OrgName.
 */
namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class OrgDeleteRequest : OrgRequest
    {
        public OrgDeleteRequest() { }
        public OrgDeleteRequest(int orgId, string orgName) : base(orgId)
        {
            this.OrgName = orgName;
        }

        public string OrgName { get; set; }
    }
}
