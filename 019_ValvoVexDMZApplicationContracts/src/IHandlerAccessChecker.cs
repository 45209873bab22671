/*
 * Guard checks that handlers run before doing work. Each method returns a bool and receives the
 * handler's IHasErrorResult, so the outcome of a check and the result object travel together.
 * Checks cover enabled features, permission bounds, organisation rights, the system organisation
 * and storage configuration.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts
{
    public interface IHandlerAccessChecker
    {
        bool CheckFeatureIsEnabled(IHasErrorResult result, string featureName);

        bool CheckUserHasMinPermission(IHasErrorResult result, UserPermissionType minUserPermission);

        /// <summary>
        /// The permission cap defaults to SysAdmin, and a sysadmin acting as an orgadmin is
        /// excluded unless the flag is passed as true.
        /// </summary>
        bool CheckUserHasMaxPermission(IHasErrorResult result, UserPermissionType maxUserPermission = UserPermissionType.SysAdmin, bool allowSysadminActingAsOrgadmin = false);

        bool CheckUserHasOrgPermission(IHasErrorResult result, int orgId, string action);
        bool CheckUserHasOrgPermission(IHasErrorResult result, string action);

        /// <summary>
        /// isErrorWhenTrue picks which outcome counts as failure, so one method serves both "must
        /// be" and "must not be".
        /// </summary>
        bool CheckIsSystemOrg(IHasErrorResult result, int orgId, bool isErrorWhenTrue);

        bool CheckIsSysAdminInSystemOrg(IHasErrorResult result, bool isErrorWhenTrue);

        /// <summary>
        /// Takes the configurations to refuse, not the ones to allow.
        /// </summary>
        bool CheckAllowedFileSystemConfig(IHasErrorResult result, FileSystemConfigTypes[] disallowedConfigTypes);
    }
}
