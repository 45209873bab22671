/*
 * Moves a package to another folder for the current user. After the shared permission check, the
 * request's identifiers go to the message engine's move call. On success the moved message is
 * loaded and mapped to a PackageDto. On failure the global engine's last error code and
 * description become the result's error.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Packages
{
    /// <summary>
    /// Move a package from the current location to a different folder.
    /// </summary>
    public class PackageMoveHandler : BaseCheckPermissionHandler, IRequestHandler<MovePackageRequest, PackageDetailsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IMsgEngine _msgEngine;
        private readonly ICurrentUser _currentUser;

        /// <summary>
        /// Used by SetError to turn engine error codes into result error types; engine code 2020 is
        /// reported as an Access error.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Access }
        };

        public PackageMoveHandler(IGlobalEngine globalEngine, IMsgEngine msgEngine, ICurrentUser currentUser,
            ISILGetMsg silGetMsg) : base(silGetMsg)
        {
            _globalEngine = globalEngine;
            _msgEngine = msgEngine;
            _currentUser = currentUser;
        }

        public PackageDetailsResult Handle(MovePackageRequest request)
        {
            var result = new PackageDetailsResult();

            // The lambda is true for a user who is neither a sysadmin-or-higher nor a sysadmin
            // acting as an org admin. When the base check returns false, the result goes back
            // before the engine is called.
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            var id = request.Id;
            var packageId = request.PackageId;
            // Both identifiers are passed by ref, so MsgMove can replace them. The values it
            // leaves behind are the ones used to load the moved message.
            if (_msgEngine.MsgMove(ref packageId, ref id, request.SourceMailboxId))
            {
                result.Package = Mapper.Map<SILMsgInfo, PackageDto>(_msgEngine.MsgGetMessageObj(packageId, id));
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
			return result;
        }
    }
}
