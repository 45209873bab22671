/*
 * Applies one change to a user account per request (a password, a status, or a single named
 * setting) through the user engine, then returns the user's refreshed details. Handle first
 * gathers the optional request fields into a name-to-value settings map and rejects the request if
 * password, status and settings together number more than one. Otherwise it runs the password or
 * status operation, or sends the single setting. On success the details come from the injected
 * get-details handler, given the same request as a UserRequest. On failure the engine's last error
 * code and description are read from the global engine and classified through _errorCodeMap, with
 * setting failures first passing through MaskEngineError.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Application.Users
{
    public class UpdateUserHandler : IRequestHandler<UpdateUserRequest, UserDetailsResult>
    {
        /// <summary>
        /// Upper bound on the sum of password, status and setting entries in one request. For
        /// example, a password plus an email gives 1 + 0 + 1 = 2, which is rejected.
        /// </summary>
        private const int MAX_ALLOWED_PROP_COUNT = 1;

        /// <summary>
        /// Engine setting names: CollectSettings uses them as dictionary keys, and ChangeSetting
        /// passes the key unchanged to UserChangeSetting.
        /// </summary>
        private const string AUTH_METHOD_SETTING = "authmethod";
        private const string DEFAULT_FOLDER_SETTING = "defaultfolder";
        private const string EMAIL_SETTING = "email";
        private const string EMAIL_FORMAT_SETTING = "emailformat";
        private const string FORCE_CHANGE_PASSWORD_SETTING = "forcepasswordchange";
        private const string LANGUAGE_SETTING = "language";
        private const string NOTES_SETTING = "notes";
        private const string NOTIFICATION_SETTING = "notification";
        private const string PERMISSION_SETTING = "permission";
        private const string QUOTA_SETTING = "quota";
        private const string REALNAME_SETTING = "realname";

        private readonly IUserEngine userEngine;
        private readonly IGlobalEngine globalEngine;
        private readonly ISILGetMsg _i18N;
        private readonly IRequestHandler<UserRequest, UserDetailsResult> _getDetailsHandler;
        /// <summary>
        /// Passed to every SetError call that takes an engine code, so the code can be classed as a
        /// validation error, forbidden or bad request; both 2010 and 2020 are classed as Forbidden.
        /// </summary>
        private readonly Dictionary<
            int,
            ErrorType
        > _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2076 /*SIL_ERR_USER_NAME_INVALID*/, ErrorType.ValidationError},
            { 2056 /*SIL_ERR_USER_NAME_LENGTH*/, ErrorType.ValidationError},
            { 2411 /*SIL_ERR_USER_MUST_HAVE_PASSWORD*/, ErrorType.ValidationError},
            { 2850 /*SIL_ERR_USER_PASSWORD_TOO_WEAK*/, ErrorType.ValidationError },
            { 2410 /*SIL_ERR_USER_INVALID_PASSWORD*/, ErrorType.ValidationError },
            { 2010 /*SIL_ERR_FORBIDDEN_USER*/, ErrorType.Forbidden },
            { 2020 /*SIL_ERR_USER_NOT_FOUND*/, ErrorType.Forbidden},
            { 2413 /*SIL_ERR_USER_PERMISSION_DRAFT*/, ErrorType.BadRequest }
        };

        public UpdateUserHandler(
            IUserEngine userEngine,
            IGlobalEngine globalEngine,
            ISILGetMsg i18N,
            IRequestHandler<UserRequest, UserDetailsResult> getDetailsHandler
        )
        {
            this.userEngine = userEngine;
            this.globalEngine = globalEngine;
            _i18N = i18N;
            _getDetailsHandler = getDetailsHandler;
        }

        public UserDetailsResult Handle(UpdateUserRequest request)
        {
            UserDetailsResult result = new UserDetailsResult();
            Dictionary<string, string> settings = CollectSettings(request);

            // Runs before any engine call, so an over-full request changes nothing; the error
            // message receives the text "1" as its argument.
            if (HasMorePropertiesThanAllowed(request, settings))
            {
                result.SetError(
                    ErrorType.ValidationError,
                    _i18N.GetMsg(90008, 1.ToString())
                );
                return result;
            }

            // Password is checked before status. After the count check at most one of them is
            // present, and when one is, the settings map is empty.
            Func<UpdateUserRequest, bool> operation = GetOperation(request);
            bool success;

            if (operation != null)
            {
                success = operation(request);
                SetOperationResult(success, request, result);
            }
            else if (settings.Count > 0)
            {
                // Only the settings path asks for masking, so a reserved user looks the same as an
                // unknown one here.
                success = ChangeSetting(request, settings);
                SetOperationResult(success, request, result, true);
            }
            else
            {
                // Reached when the request has no password, no status and no non-blank setting.
                result.SetError(ErrorType.EmptyRequest, _i18N.GetMsg(90003));
            }

            return result;
        }

        /// <summary>
        /// On success the result is filled from a fresh details lookup. On failure the global
        /// engine's ErrorCode and ErrorDescription are read, so this must run straight after the
        /// engine call whose failure it reports.
        /// </summary>
        private void SetOperationResult(
            bool success,
            UpdateUserRequest message,
            UserDetailsResult result,
            bool shouldMaskEngineError = false
        )
        {
            if (success)
            {
                GetDetails(message, result);
                return;
            }

            if (!shouldMaskEngineError)
            {
                result.SetError(
                    globalEngine.ErrorCode,
                    globalEngine.ErrorDescription,
                    _errorCodeMap
                );
                return;
            }

            MaskEngineError(result);
        }

        /// <summary>
        /// In the reserved-user case the engine's description is replaced by localized message
        /// 30258, and code 2020 is reported instead.
        /// </summary>
        private void MaskEngineError(IHasErrorResult result)
        {
            /* 2010 SIL_ERR_FORBIDDEN_USER Reserved users, from a perspective of the Web App,
            should have the same error message as the error raised when trying to pass null or an incorrect value - 2020 SIL_ERR_USER_NOT_FOUND */
            if (globalEngine.ErrorCode == 2010)
            {
                result.SetError(2020 /*SIL_ERR_USER_NOT_FOUND*/, _i18N.GetMsg(30258), _errorCodeMap);
                return;
            }

            result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
        }

        private static bool HasMorePropertiesThanAllowed(
            UpdateUserRequest message,
            Dictionary<string, string> settings
        )
        {
            // HasPassword and HasStatus are passed as method groups and each counts 1 when it
            // returns true.
            return Count(message.HasPassword) + Count(message.HasStatus) + settings.Count
                > MAX_ALLOWED_PROP_COUNT;
        }

        private static int Count(Func<bool> func)
        {
            if (func())
            {
                return 1;
            }

            return 0;
        }

        private Func<UpdateUserRequest, bool> GetOperation(UpdateUserRequest message)
        {
            Func<UpdateUserRequest, bool> operation = null;

            if (message.HasPassword())
            {
                operation = ChangePassword;
            }
            else if (message.HasStatus())
            {
                operation = ChangeStatus;
            }

            return operation;
        }

        /// <summary>
        /// If the change succeeded but the lookup fails, the result carries the lookup's error, so
        /// the caller sees a failure even though the change was applied.
        /// </summary>
        private void GetDetails(UserRequest message, UserDetailsResult result)
        {
            UserDetailsResult userDetailsResult = _getDetailsHandler.Handle(message);
            if (userDetailsResult.IsSuccessful)
            {
                result.User = userDetailsResult.User;
                return;
            }

            result.Error = userDetailsResult.Error;
        }

        /// <summary>
        /// Copies the values into locals because the engine call takes them by ref. The cleaned
        /// password is passed twice, as both ref arguments, the user hash is a one-character string
        /// holding char.MinValue, and forcePasswordChange and validationFlags are fixed at "0" and
        /// "1".
        /// </summary>
        private bool ChangePassword(UpdateUserRequest message)
        {
            string forcePasswordChange = "0";
            string validationFlags = "1";
            string stuffReserved = "";
            string reservedInfo = "";
            int reservedIntValue = 0;
            bool reservedBool = false;
            // XHTMLUnClean is applied to the incoming password before it reaches the engine.
            string newPasswordXHTMLcleaned = SILUtility.XHTMLUnClean(message.Password);
            string userID = message.Id;
            string userHash = char.MinValue.ToString();
            return userEngine.UserChangePassword(
                ref userID,
                ref userHash,
                ref newPasswordXHTMLcleaned,
                ref newPasswordXHTMLcleaned,
                ref forcePasswordChange,
                -2,
                ref validationFlags,
                ref reservedBool,
                ref stuffReserved,
                ref reservedInfo,
                ref reservedIntValue,
                ""
            );
        }

        private bool ChangeStatus(UpdateUserRequest message)
        {
            // Status is nullable, and GetValueOrDefault would give the default value if it were
            // null. This operation is chosen only when HasStatus returned true, and the value is
            // sent as its ToString text.
            string newStatus = message.Status.GetValueOrDefault().ToString();
            return userEngine.UserChangeSecurity(
                message.Id,
                newStatus,
                message.StatusNote,
                false
            );
        }

        /// <summary>
        /// Sends only the first entry; the count check in Handle guarantees there is at most one.
        /// </summary>
        private bool ChangeSetting(UpdateUserRequest message, Dictionary<string, string> settings)
        {
            bool result = false;
            var firstSetting = settings.FirstOrDefault();
            // Comparing with the default pair guards an empty map, in which case false is returned
            // without calling the engine; Handle itself calls this only when the map has entries.
            if (!firstSetting.Equals(default(KeyValuePair<string, string>)))
            {
                string userID = message.Id;
                string settingName = firstSetting.Key;
                string settingValue = firstSetting.Value;
                result = userEngine.UserChangeSetting(
                    ref userID,
                    ref settingName,
                    ref settingValue,
                    false);
            }

            return result;
        }

        /// <summary>
        /// Enum values are sent as their integer text, ForceChangePassword as "1" or "0", and
        /// nullable numbers as their value's text. Null, empty or whitespace-only strings are
        /// skipped, so a blank email, language, notes or full name never becomes a setting. Each
        /// key is added at most once, so Add cannot throw on duplicates.
        /// </summary>
        private static Dictionary<string, string> CollectSettings(UpdateUserRequest message)
        {
            Dictionary<string, string> settings = new Dictionary<string, string>();
            if (message.AuthMethod.HasValue)
            {
                settings.Add(AUTH_METHOD_SETTING, ((int)message.AuthMethod.Value).ToString());
            }

            if (message.DefaultFolderId.HasValue)
            {
                // ToString on a nullable that has a value yields the underlying value's text, for
                // example 42 becomes "42".
                settings.Add(DEFAULT_FOLDER_SETTING, message.DefaultFolderId.ToString());
            }

            if (!string.IsNullOrWhiteSpace(message.Email))
            {
                settings.Add(EMAIL_SETTING, message.Email);
            }

            if (message.EmailFormat.HasValue)
            {
                settings.Add(EMAIL_FORMAT_SETTING, ((int)message.EmailFormat.Value).ToString());
            }

            if (message.ForceChangePassword.HasValue)
            {
                settings.Add(
                    FORCE_CHANGE_PASSWORD_SETTING,
                    message.ForceChangePassword.Value ? "1" : "0"
                );
            }

            if (!string.IsNullOrWhiteSpace(message.Language))
            {
                settings.Add(LANGUAGE_SETTING, message.Language);
            }

            if (!string.IsNullOrWhiteSpace(message.Notes))
            {
                settings.Add(NOTES_SETTING, message.Notes);
            }

            if (message.ReceivesNotification.HasValue)
            {
                settings.Add(
                    NOTIFICATION_SETTING,
                    ((int)message.ReceivesNotification.Value).ToString()
                );
            }

            if (message.Permission.HasValue)
            {
                settings.Add(PERMISSION_SETTING, ((int)message.Permission.Value).ToString());
            }

            if (message.FolderQuota.HasValue)
            {
                settings.Add(QUOTA_SETTING, message.FolderQuota.ToString());
            }

            // FullName is stored under the engine's "realname" setting name.
            if (!string.IsNullOrWhiteSpace(message.FullName))
            {
                settings.Add(REALNAME_SETTING, message.FullName);
            }

            return settings;
        }
    }
}
