/*
 * Adds an existing file as an attachment, then returns that attachment's details. After the
 * permission check, the message engine builds the attachment from the source file id. The new id
 * goes to the injected details handler, and its result replaces the one built here.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Packages
{
    public class AddFileAsAttachmentHandler : BaseCheckPermissionHandler,
        IRequestHandler<FileAsAttachmentRequest, FileDetailsResult>
    {
        private readonly ICurrentUser _currentUser;
        private readonly IMsgEngine _msgEngine;
        private readonly IRequestHandler<AttachmentRequest, FileDetailsResult> _getAttachmentDetailsHandler;

        public AddFileAsAttachmentHandler(
            ICurrentUser currentUser,
            ISILGetMsg getMsg,
            IMsgEngine msgEngine,
            IRequestHandler<AttachmentRequest,
            FileDetailsResult> getAttachmentDetailsHandler)
            : base(getMsg)
        {
            _currentUser = currentUser;
            _msgEngine = msgEngine;
            _getAttachmentDetailsHandler = getAttachmentDetailsHandler;
        }

        public FileDetailsResult Handle(FileAsAttachmentRequest request)
        {
            var result = new FileDetailsResult();
            // The lambda is true only for users who are neither sys admin or higher nor a sys
            // admin acting as an org admin. When the base check fails, the result is returned as
            // the check left it.
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            var msgId = _msgEngine.MsgAddAttachmentFromExisting(request.SourceFileId);
            // The details handler runs its own permission check and error mapping, so any error in
            // the returned result comes from that lookup.
            result = _getAttachmentDetailsHandler.Handle(new AttachmentRequest(msgId));
            return result;
        }
    }
}
