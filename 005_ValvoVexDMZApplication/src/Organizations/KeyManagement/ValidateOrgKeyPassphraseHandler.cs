/*
 * Checks a proposed organization key passphrase without storing it. After the four access checks,
 * the passphrase must pass the utility's strength test and then yield a valid key through the org
 * key provider. Both failures use code 2680, mapped to OferFailure, and differ only in their
 * localized message. A passphrase that passes both checks returns a result with no error.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Features;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class ValidateOrgKeyPassphraseHandler : IRequestHandler<ValidateOrgKeyPassphraseRequest, HasErrorResult>
  {
    private readonly SILUtility _utility;
    private readonly IOrgKeyProvider _orgKeyProvider;
    private readonly ISILGetMsg _I18N;
    private readonly IHandlerAccessChecker _accessChecker;

    /// <summary>
    /// Both passphrase failures raise 2680, and this map classifies that code as OferFailure.
    /// </summary>
    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      { 2680, ErrorType.OferFailure }
    };

    public ValidateOrgKeyPassphraseHandler(
      SILUtility utility,
      IOrgKeyProvider orgKeyProvider, 
      ISILGetMsg I18N,
      IHandlerAccessChecker accessChecker)
    {
      _utility = utility;
      _orgKeyProvider = orgKeyProvider;
      _I18N = I18N;
      _accessChecker = accessChecker;
    }

    public HasErrorResult Handle(ValidateOrgKeyPassphraseRequest request)
    {
      var result = new HasErrorResult();

      // Unlike the pause, resume and estimate handlers, permission is checked before the feature
      // flag. A non-admin therefore gets the permission error even when the feature is off.
      if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          !_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // Strength is checked first, so the key provider is only asked about passphrases that
      // already pass the strength test.
      if (!_utility.IsStrongPassphrase(request.Passphrase))
      {
        result.SetError(2680, _I18N.GetMsg(30567), _errorCodeMap);
      }
      else if (!_orgKeyProvider.PassphraseResultsInValidKey(request.Passphrase))
      {
        // Same code as the weak-passphrase case; only the message text tells the two failures
        // apart.
        result.SetError(2680, _I18N.GetMsg(30568), _errorCodeMap);
      }

      return result;
    }
  }
}
