/*
 * Creates a user through the user engine, either as a new account or as a clone of an existing
 * user when a source user ID is given, and returns the new user's full details. Handle calls
 * AddUser, which fills in defaults and picks one of the two engine calls. On success, the new ID
 * goes to the injected user-details handler, which supplies the user object. On failure, the last
 * error code and description are read from the global engine rather than from the add call. The
 * code is mapped to an error category that also depends on whether the request was a clone.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using System;

namespace ValvoVex.DMZ.Application.Users
{
    public class AddUserHandler : IRequestHandler<UserAddRequest, UserAddResult>
    {
        /// <summary>
        /// Performs the add and clone calls; the new user's ID comes back through a ref argument.
        /// </summary>
        private readonly IUserEngine userEngine;
        /// <summary>
        /// Read only after a failed add, to get the engine's error code and description.
        /// </summary>
        private readonly IGlobalEngine globalEngine;
        private readonly IRequestHandler<UserRequest, UserDetailsResult> _userDetailsHandler;
        public AddUserHandler(
            IUserEngine userEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<UserRequest, UserDetailsResult> userDetailsHandler
        )
        {
            this.userEngine = userEngine;
            this.globalEngine = globalEngine;
            _userDetailsHandler = userDetailsHandler;
        }

        public UserAddResult Handle(UserAddRequest request)
        {
            UserAddResult result = new UserAddResult();
            // An empty string here means the add failed.
            string newUserId = AddUser(request);

            // Only the ID is tested, so an engine call that reported success but left the ID empty
            // is also treated as a failure.
            if (!string.IsNullOrEmpty(newUserId))
            {
                // Only the User part of the details result is kept, so an error from the lookup is
                // not copied into this result.
                result.UserAdded = _userDetailsHandler.Handle(new UserRequest { Id = newUserId })
                                   .User;
            }
            else
            {
                // The request is passed along because code 2010 maps to a different category for
                // clone and plain adds.
                result.SetError(
                    GetErrorTypeFromCode(globalEngine.ErrorCode, request),
                    globalEngine.ErrorDescription,
                    globalEngine.ErrorCode
                );
            }

            return result;
        }

        private string AddUser(UserAddRequest request)
        {
            // A missing full name falls back to the username: Username "u1" with FullName ""
            // creates the user with full name "u1".
            string fullName = String.IsNullOrEmpty(request.FullName)
                ? request.Username
                : request.FullName;
            // Always has a value after this line, which the plain-add path depends on when it
            // reads Value. The clone path never uses it, so a requested permission is ignored when
            // cloning.
            UserPermissionType? userPermission = request.Permission.HasValue
                ? request.Permission
                : UserPermissionType.StandardUser;

            string newUserId = string.Empty;
            bool success = false;

            // Any non-empty SourceUserId selects cloning.
            if (!string.IsNullOrEmpty(request.SourceUserId))
            {
                success = ExecuteEngineUserAddClone(request, ref newUserId, fullName);
            }
            else
            {
                success = ExecuteEngineUserAdd(request, ref newUserId, fullName, userPermission);
            }

            if (!success)
            {
                return string.Empty;
            }

            return newUserId;
        }

        /// <summary>
        /// Copies request values into locals because the engine takes most arguments by ref. The
        /// generated ID is written back through newUserId.
        /// </summary>
        private bool ExecuteEngineUserAddClone(
            UserAddRequest request,
            ref string newUserId,
            string fullName
        )
        {
            string reserved = "";
            string reserved3 = "";

            string cloneUserID = request.SourceUserId;
            string userName = request.Username;
            string realName = fullName;
            string newPassTxt = request.Password;
            // Both password arguments get the same request value, so the confirmation always
            // matches.
            string newPassTxt2 = request.Password;

            // The engine takes this flag as a string, so the bool is converted with
            // SILUtility.BoolToStr.
            string tmpForcePasswordChange = SILUtility.BoolToStr(
                request.ForceChangePassword
            );
            string emailAddress = request.Email;
            string userNotes = request.Notes;
            // The clone call always passes false for both of these flags, whatever the request
            // says.
            bool keepClonedDefaultFolder = false;
            bool leaveLogDirInPlace = false;
            int homeFolderOption = (int)request.HomeFolderInUseOption;
            return this.userEngine.UserAddClone(
                ref cloneUserID,
                ref userName,
                ref newUserId,
                ref realName,
                ref newPassTxt,
                ref newPassTxt2,
                ref tmpForcePasswordChange,
                ref emailAddress,
                ref userNotes,
                "",
                request.HomeFolderPath,
                keepClonedDefaultFolder,
                leaveLogDirInPlace,
                3,
                homeFolderOption,
                ref reserved,
                ref reserved3,
                ""
            );
        }

        /// <summary>
        /// Plain add; userPermission must have a value, which AddUser guarantees by defaulting it.
        /// </summary>
        private bool ExecuteEngineUserAdd(
            UserAddRequest request,
            ref string newUserId,
            string fullName,
            UserPermissionType? userPermission
        )
        {
            string reserved = "";
            string reserved3 = "";
            string reserved4 = "";
            string reserved5 = "";

            string authMethod = "";
            bool unlockLockedGroups = false;
            bool keepDefaultFolder = false;
            bool reservedBool = false;
            string languageID = "";
            string authParms = "";

            // newUserId is filled through ref; the bool return is the only success signal passed
            // back to AddUser.
            bool success = this.userEngine.UserAdd(
                request.Username,
                ref newUserId,
                request.Password,
                request.Password /* pass in password again for confirm*/
                ,
                SILUtility.BoolToStr(request.ForceChangePassword),
                request.OrgID,
                fullName,
                request.Email,
                1.ToString(),
                (int)userPermission.Value,
                request.Notes,
                reserved,
                request.HomeFolderPath,
                ref authMethod,
                ref reserved3,
                ref reserved4,
                ref unlockLockedGroups,
                ref languageID,
                ref keepDefaultFolder,
                ref reservedBool,
                3, /* notification pref */
                (int)request.HomeFolderInUseOption,
                ref reserved5,
                ref authParms,
                "",
                false
            );
            return success;
        }

        /// <summary>
        /// Turns an engine error code into an ErrorType. For example, 2074 becomes ValidationError
        /// and 2020 becomes NotFound.
        /// </summary>
        private ErrorType GetErrorTypeFromCode(int engineErrorCode, UserAddRequest request)
        {
            ErrorType result = ErrorType.None;
            switch (engineErrorCode)
            {
                case 2008: // Invalid permission value
                case 2413: // Draft user permission
                    result = ErrorType.BadRequest;
                    break;

                case 2020: // Source user not found for Clone user
                case 4350:
                    result = ErrorType.NotFound;
                    break;

                case 2072: // User must have a username
                case 2074: // Username already in use
                case 2076: // Invalid Username
                case 2106: // Password too long
                case 2107: // Password too short
                case 2410: // Invalid password
                case 2411: // User must have password
                case 2412: // Invalid quota
                case 2850: // Weak password
                case 3116: // Password as name is not allowed
                    result = ErrorType.ValidationError;
                    break;

                // The same code means Forbidden for a clone (SourceUserId set) and ValidationError
                // for a plain add.
                case 2010: // can't clone reserved users
                    if (!string.IsNullOrEmpty(request.SourceUserId))
                    {
                        result = ErrorType.Forbidden;
                    }
                    else
                    {
                        result = ErrorType.ValidationError;
                    }

                    break;
                // Unlisted codes give ErrorType.None, but Handle still records the code and
                // description.
                default:
                    result = ErrorType.None;
                    break;
            }

            return result;
        }
    }
}
