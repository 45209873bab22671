/*
 * Applies partial updates to an existing package: toggling its new/not-new flag and recalling it.
 * The package is then reloaded and returned as a PackageDto. Steps run in a fixed order:
 * permission check, a check that something is to be updated, the IsNew change, then the recall.
 * The first failure returns immediately. An IsNew change already made stays in effect if the
 * recall then fails.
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
    public class UpdatePackageHandler : BaseCheckPermissionHandler, IRequestHandler<UpdatePackageRequest, PackageDetailsResult>
    {
        private readonly IMsgEngine _msgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _silGetMsg;
        private readonly IRequestHandler<PackageActionRequest, PackageDetailsResult> _packageDetailsHandler;
        private readonly ICurrentUser _currentUser;
        
        private static readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Access },
            { 2850, ErrorType.ValidationError },
            { 2062, ErrorType.FileNotFound },
        };

        public UpdatePackageHandler(IMsgEngine msgEngine, IGlobalEngine globalEngine, ISILGetMsg silGetMsg, 
            IRequestHandler<PackageActionRequest, PackageDetailsResult> packageDetailsHandler, ICurrentUser currentUser) : base(silGetMsg)
        {
            _msgEngine = msgEngine;
            _globalEngine = globalEngine;
            _silGetMsg = silGetMsg;
            _packageDetailsHandler = packageDetailsHandler;
            _currentUser = currentUser;
        }

        public PackageDetailsResult Handle(UpdatePackageRequest request)
        {
            var result = new PackageDetailsResult();

            // The lambda is true for a user who is neither a sysadmin-or-higher nor a sysadmin
            // acting as an org admin. When the base check returns false, the result is returned
            // unchanged.
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // A request with nothing to change is rejected as BadRequest with message 90003.
            if (!request.HasFieldsToUpdate())
            {
                result.SetError(ErrorType.BadRequest, _silGetMsg.GetMsg(90003));
                return result;
            }

            if (request.ShouldChangeIsNew())
            {
                // Loads the package through the injected details handler first. A failure there,
                // such as an access or lookup error, is copied into the result as-is. On success
                // it supplies the mailbox when the request has none.
                var package = _packageDetailsHandler.Handle(new PackageActionRequest
                {
                    Id = request.Id
                });
                if (!package.IsSuccessful)
                {
                    result.Error = package.Error;
                    return result;
                }

                var mailboxId = string.IsNullOrEmpty(request.MailboxId) ? package.Package.MailboxId : request.MailboxId;
                // The engine mark calls take a list by ref, so the single id is wrapped in a
                // one-element list.
                IEnumerable<string> listId = new List<string> { request.Id };

                // True marks the package as new and false marks it as not new. A false return from
                // either call is reported using the global engine's last error.
                var succeeded = request.IsNew.Value
                    ? _msgEngine.MsgINLISTMarkNew(ref listId, mailboxId)
                    : _msgEngine.MsgINLISTMarkNotNew(ref listId, mailboxId);
                
                if (!succeeded)
                {
                    result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                    return result;
                }
            }

            if (request.ShouldRecall())
            {
                // Only Recalled = true can be applied. Asking to set it to false fails with code
                // 2850 (a ValidationError) and message 30320.
                if (!request.Recalled.Value)
                {
                    result.SetError(2850, _silGetMsg.GetMsg(30320), _errorCodeMap);
                    return result;
                }

                // The recall uses the request's MailboxId directly, not the mailbox looked up for
                // the IsNew change.
                if (!_msgEngine.MsgRecall(request.Id, request.MailboxId))
                {
                    result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                    return result;
                }
            }

            // The returned package is reloaded after all changes, so it reflects the updated flag
            // and recall state.
            result.Package = Mapper.Map<SILMsgInfo, PackageDto>(_msgEngine.MsgGetMessageObj(request.Id, request.MailboxId, "", false));
            return result;
        }
    }
}
