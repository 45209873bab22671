using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Application
{
  public class HandlerAccessChecker : IHandlerAccessChecker
  {
    private readonly ISILGetMsg _i18N;
    private readonly IFeatureDiscoveryService _featureDiscoveryService;
    private readonly ICurrentUser _currentUser;
    private readonly IConfigurationProvider _configProvider;

    /// <summary>
    /// Codes that share a message still map to different error types. 3450 and 3980 both use
    /// message 10001, yet one is a conflict and the other a validation error, so the code chosen
    /// decides how the client sees the failure.
    /// </summary>
    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      { 3450, ErrorType.ConflictError }, // 'Feature Not Permitted To Use'
      { 3980, ErrorType.ValidationError }, // 'Feature Not Permitted To Use'
      { 2072, ErrorType.ValidationError }, // 'Application.Main.TaskComplete'
      { 2020, ErrorType.ConflictError } // 'Application.Error.StepUpRequired'
    };

    public HandlerAccessChecker(
      ISILGetMsg i18N,
      IFeatureDiscoveryService featureDiscoveryService,
      ICurrentUser currentUser,
      IConfigurationProvider configProvider
    )
    {
      _i18N = i18N;
      _featureDiscoveryService = featureDiscoveryService;
      _currentUser = currentUser;
      _configProvider = configProvider;
    }

    /// <summary>
    /// Check if a feature is enabled.
    /// </summary>
    /// <param name="result">The result to catch the error.</param>
    /// <param name="featureName">The name of the feature to test against.</param>
    /// <returns>True if the feature is enabled; otherwise, false.</returns>
    public bool CheckFeatureIsEnabled(IHasErrorResult result, string featureName)
    {
      if (_featureDiscoveryService.IsFeatureEnabled(featureName))
      {
        return true;
      }

      // 3450: Feature Not Permitted To Use
      result.SetError(3450, _i18N.GetMsg(10001), _errorCodeMap);
      return false;
    }
    /// <summary>
    /// Checks that the user has a max permission.
    /// </summary>
    /// <param name="result"> The Result to catch the error. </param>
    /// <param name="maxUserPermission"> The user permission to check. </param>
    /// <param name="allowSysAdminActingAsOrgAdmin"> 
    /// bool to allow a SysAdmin acting as an admin to to pass through this check (used in some trusted host calls)
    /// This feels like a really bad pattern, and we should try to find a way around it.
    /// The problem is that an OrgAdmin is a permission on the user in the org, not a system wide permission or an inherited permission
    /// </param>
    /// <returns> True if the user permissions are max or less of those allowed, otherwise false if not.  </returns>
    public bool CheckUserHasMaxPermission(IHasErrorResult result, UserPermissionType maxUserPermission = UserPermissionType.SysAdmin, bool allowSysAdminActingAsOrgAdmin = false)
    {
      // Both parts must hold. A permission at or below the maximum is not enough when the user is
      // a sysadmin acting as an org admin, unless the caller opts in. The default maximum is
      // SysAdmin, so by default only that acting case is refused.
      if (_currentUser.Permission <= maxUserPermission && (allowSysAdminActingAsOrgAdmin || !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
      {
        return true;
      }

      // Application.Error.StepUpRequired
      result.SetError(2020, _i18N.GetMsg(90517), _errorCodeMap);
      return false;
    }

    /// <summary>
    /// Checks that the user has a min permission.
    /// POST VALIDATION: This invokes the set error method of the result when the user does not have permission.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <param name="minUserPermission"> The user permission to check. </param>
    /// <returns> True if the user permissions are min or greater of those allowed, otherwise false if not. </returns>
    public bool CheckUserHasMinPermission(IHasErrorResult result, UserPermissionType minUserPermission)
    {
      // The comparison uses the enum's numeric order, so adding or reordering permission values
      // changes who passes here and in the maximum check.
      if (_currentUser.Permission >= minUserPermission)
      {
        return true;
      }

      // Application.Error.StepUpRequired
      result.SetError(2020, _i18N.GetMsg(90517), _errorCodeMap);
      return false;
    }

    /// <summary>
    /// Checks that the user has permission on an Org.
    /// POST VALIDATION: This invokes the set error method of the result when the user does not have permission.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <param name="orgId"> The organization ID to check. </param>
    /// <param name="action"> The organization action to check on the user. </param>
    /// <returns> True if the user has permission on the Org, otherwise false if not. </returns>
    public bool CheckUserHasOrgPermission(IHasErrorResult result, int orgId, string action)
    {
      if (_currentUser.MayXInst(orgId, action))
      {
        return true;
      }

      // Application.Error.StepUpRequired
      result.SetError(2020, _i18N.GetMsg(90517), _errorCodeMap);
      return false;
    }

    /// <summary>
    /// Check that the user has permission on the Org.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <param name="action"> The organization permission to check on the user. </param>
    /// <returns> True if the user has permission on the current Org, otherwise false if not. </returns>
    public bool CheckUserHasOrgPermission(IHasErrorResult result, string action)
    {
      // This checks the user's own current org, taken from InstID at call time.
      return CheckUserHasOrgPermission(result, _currentUser.InstID, action);
    }

    /// <summary>
    /// Checks that the orgID is the System Org.
    /// POST VALIDATION: This invokes the set error method of the result when the isErrorWhenTrue is true.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <param name="orgId"> The org ID to check if it's the System Org. </param>
    /// <param name="isErrorWhenTrue"> Set to true for the error to be thrown, otherwise false. </param>
    /// <returns> True if the user has permission in the System Org, otherwise false if not. </returns>
    public bool CheckIsSystemOrg(IHasErrorResult result, int orgId, bool isErrorWhenTrue)
    {
      var isSystemOrg = orgId == 0;

      // The error is set when the org's system status matches the flag: with the flag true a
      // system org (id 0) is rejected, with it false any other org is rejected. The return value
      // is the plain system-org test either way, so callers must read the result's error, not the
      // bool.
      if (!(isSystemOrg ^ isErrorWhenTrue))
      {
        result.SetError(2072, _i18N.GetMsg(30202, orgId.ToString()), _errorCodeMap);
      }

      return isSystemOrg;
    }

    /// <summary>
    /// Checks if the current user is a sysadmin in the system org.
    /// POST VALIDATION: This invokes the set error method of the result when isErrorWhenTrue is true.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <returns> True if the user permissions are exclusively SysAdmin in the System Org, otherwise false if not. </returns>
    public bool CheckIsSysAdminInSystemOrg(IHasErrorResult result, bool isErrorWhenTrue)
    {

      var isSystemOrg = _currentUser.InstID == 0;
      var isSysAdmin = _currentUser.Permission == UserPermissionType.SysAdmin;

      var hasSysAdminPermissionAtSystemOrg = isSystemOrg && isSysAdmin;

      // Same XOR rule as the org check: with the flag true a sysadmin in org 0 gets the error,
      // with it false everyone else does. A sysadmin whose InstID is 5 counts as not in the system
      // org.
      if (!(hasSysAdminPermissionAtSystemOrg ^ isErrorWhenTrue))
      {
        // Application.Error.StepUpRequired
        result.SetError(2020, _i18N.GetMsg(90517), _errorCodeMap);
      }

      return hasSysAdminPermissionAtSystemOrg;
    }

    /// <summary>
    /// Checks if the file system configuration allows the given file system configuration types.
    /// This is the extracted logic from the PWebClusterConfigPanel_Event_Save.
    /// </summary>
    /// <param name="result"> The result to catch the error. </param>
    /// <param name="disallowedConfigTypes"> The file system configurations to disallow. </param>
    /// <returns> True if configuration is allowed, otherwise false if not. </returns>
    public bool CheckAllowedFileSystemConfig(IHasErrorResult result, FileSystemConfigTypes[] disallowedConfigTypes)
    {
      var isAllowed = true;

      var dmzFilesSettings = _configProvider.GetConfiguration<DmzFilesSettings>();
      var azureBlobSettings = _configProvider.GetConfiguration<AzureBlobSettings>();

      // Sets the flag and records code 3980 at once, so the error is only ever set together with a
      // false return.
      void TrySetAsBlocked()
      {
        isAllowed = false;
        // 3980: Feature Not Permitted To Use
        result.SetError(3980, _i18N.GetMsg(10001), _errorCodeMap);
      }

      // An empty array allows everything and sets no error. The loop stops at the first blocked
      // type, so at most one error is recorded.
      foreach (var configType in disallowedConfigTypes)
      {
        switch (configType)
        {
          case FileSystemConfigTypes.Encrypted:
            // Encrypted is blocked only when blob storage is on with encryption enabled; with
            // blob storage off this case never blocks.
            if (azureBlobSettings.IsEnabled && !dmzFilesSettings.DisableEncryption) TrySetAsBlocked();
            break;
          case FileSystemConfigTypes.ClearText:
            if (azureBlobSettings.IsEnabled && dmzFilesSettings.DisableEncryption) TrySetAsBlocked();
            break;
          // Any type not listed, including future enum values, falls through to the local-disk
          // rule.
          case FileSystemConfigTypes.LocalOrSharedDisk:
          default:
            // Allow disk also cannot use azure storage 
            if (!azureBlobSettings.IsEnabled && !dmzFilesSettings.DisableEncryption)
              TrySetAsBlocked();
            break;
        }
        // Stop the loop if already not allowed
        if (!isAllowed) break;
      }

      return isAllowed;
    }
  }
}
