/*
 * Removes an attachment by id and reports failure as an error result. After the permission check,
 * the message engine is asked to remove the attachment. On a false return, the global engine's
 * current error code and description are copied into the result, with the code turned into an
 * error type by GetErrorType.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Packages
{
    public class DeleteAttachmentHandler : BaseCheckPermissionHandler,
        IRequestHandler<AttachmentRequest, HasErrorResult>
    {
        private readonly IMsgEngine _msgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;

        public DeleteAttachmentHandler(
            IMsgEngine msgEngine,
            IGlobalEngine globalEngine,
            ICurrentUser currentUser,
            ISILGetMsg getMsg)
            : base(getMsg)
        {
            _msgEngine = msgEngine;
            _globalEngine = globalEngine;
            _currentUser = currentUser;
        }

        public HasErrorResult Handle(AttachmentRequest request)
        {
            var result = new HasErrorResult();
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // The id is passed by ref, so it must be definitely assigned first; it is seeded with
            // the same attachment id given as the first argument.
            var srcMsgId = request.Id;
            if (!_msgEngine.MsgRemoveAttachment(request.Id, ref srcMsgId))
            {
                result.SetError(
                    error: GetErrorType(_globalEngine.ErrorCode),
                    _globalEngine.ErrorDescription,
                    _globalEngine.ErrorCode);
            }

            return result;
        }

        /// <summary>
        /// Maps code 2020 to Forbidden and every other code to None. For example, 2020 gives
        /// Forbidden and 2062 gives None.
        /// </summary>
        private static ErrorType GetErrorType(int errorCode)
        {
            var errorType = ErrorType.None;
            if (errorCode == 2020)
            {
                errorType = ErrorType.Forbidden;
            }
            return errorType;
        }
    }
}
