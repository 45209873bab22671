using System.Globalization;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The organization's key management page (Arg12 instkeymanagement, the organization in Arg06),
    /// where the system check's mail about paused key rotations sends administrators: the rotation
    /// state as the key management service reports it, and the resuming of a paused rotation.
    /// </summary>
    public partial class SILHuman
    {
        private string KeyManagement(string orgArg, bool resume)
        {
            int orgId = orgArg == string.Empty ? siGlobs.objUser.InstID : ToInt(orgArg);
            if (!siGlobs.objUser.MayXInst(orgId, "keymanagement"))
                return MakePage("Key Management", Status("Error", "Only administrators of the organization may manage its keys."));
            var client = new ValvoVex.DMZ.KeyManagementServiceClient.KeyManagementServiceClient(siGlobs.Logger, new DefaultConfigurationProvider());
            KeyRotationStatusResult result = resume
                ? client.ResumeRotation(new ResumeKeyRotationRequest { OrgId = orgId })
                : client.GetStatus(new GetKeyRotationStatusRequest { OrgId = orgId });
            var sb = new StringBuilder();
            if (!result.IsSuccessful)
                sb.Append(Status("Error", result.Error.Description));
            else
            {
                if (resume)
                    sb.Append(Status("Info", "The key rotation was resumed."));
                sb.Append("<p>Key rotation: ").Append(H(result.State.ToString())).Append("</p>");
                if (result.State == KeyRotationState.RotationPaused)
                {
                    sb.Append("<form method=\"post\" action=\"").Append(Page_).Append("\">");
                    Hidden(sb, "transaction", "instkeyresume");
                    Hidden(sb, "csrftoken", siGlobs.objUtility.GetCT());
                    Hidden(sb, "Arg06", orgId.ToString(CultureInfo.InvariantCulture));
                    sb.Append("<p><input type=\"submit\" value=\"Resume\"></p></form>");
                }
            }
            return MakePage("Key Management", sb.ToString());
        }
    }
}
