#pragma warning disable 618
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application
{
  /// <summary>
  /// Class that provides common error response for hander that checks permission
  /// Common error messages Example:
  ///     - Limited Admin: Application.Main.NoPermission
  ///     - User Trying to Access Limited Admin Endpoint: Application.Error.StepUpRequired 
  /// <para>
  /// DEPRECATED! Please use HandlerAccessChecker instead.
  /// </para>
  /// </summary>
  [Obsolete("Use HandlerAccessChecker", false)]
  public abstract class BaseCheckPermissionHandler
  {
    protected readonly ISILGetMsg I18N;

    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      {2020, ErrorType.ConflictError} // User Trying to Access Limited Admin Endpoint: Application.Error.StepUpRequired 
    };

    /// <summary>
    /// The message source is held for subclasses; it is not checked for null here, so a null one
    /// fails only when a denial message is built.
    /// </summary>
    protected BaseCheckPermissionHandler(
      ISILGetMsg i18N
    )
    {
      I18N = i18N;
    }

    /// <summary>
    /// Checks user access. Common errors are handled in <paramref name="result"/>
    /// </summary>
    /// <param name="result"> Result used to show error message to client </param>
    /// <param name="isAllowed"> Function to check endpoint access </param>
    /// <returns>
    /// True if user is allowed to use endpoint, otherwise false
    /// </returns>
    public bool IsAllowedToUseEndpoint(IHasErrorResult result, Func<bool> isAllowed)
    {
      // The delegate runs once per call; any exception it throws passes to the caller and no error
      // is set on the result.
      if (isAllowed())
      {
        return true;
      }

      // Application.Error.StepUpRequired
      result.SetError(2020, I18N.GetMsg(90517), _errorCodeMap);
      // On denial the result always carries code 2020, which the map turns into a conflict error
      // rather than a validation error.
      return false;
    }
  }
}  
