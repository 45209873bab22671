/*
 * Result of updating password permissions: the resulting settings, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordPermissionsUpdateResult : HasErrorResult
    {
        public PasswordPermissionsDto PasswordPermissions { get; set; }
    }
}
