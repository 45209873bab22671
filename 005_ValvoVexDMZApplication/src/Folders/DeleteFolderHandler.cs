/*
 * Deletes a folder by id through IFolderEngine and turns a failed delete into an error result.
 * Handle calls FolderDelete once. When that call returns false, the handler reads the error code
 * and description from IGlobalEngine and classifies them through _errorCodeMap, so the result
 * carries whatever those shared properties hold after the call.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.Collections.Generic;
    using global::ValvoVex.DMZ.Application.Contracts.Engine;
    using global::ValvoVex.DMZ.Application.Contracts.Folders;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = Contracts.Result.Errors;

    public class DeleteFolderHandler : IRequestHandler<FolderRequest, HasErrorResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _iSilGetMsg;

        /// <summary>
        /// Both listed engine codes are classed as ObjectNotFound, and SetError receives this whole
        /// map together with the raw code.
        /// </summary>
        private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2056, Errors.ErrorType.ObjectNotFound },
            { 2020, Errors.ErrorType.ObjectNotFound }
        };

        public DeleteFolderHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            ISILGetMsg iSilGetMsg)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _iSilGetMsg = iSilGetMsg;
        }

        public HasErrorResult Handle(FolderRequest request)
        {
            var result = new HasErrorResult();
            // One variable, starting null, is passed for both ref list arguments, and this handler
            // never reads whatever the engine writes back into it.
            List<string> folderInformation = null;
            if (!_folderEngine.FolderDelete(request.Id, true, ref folderInformation, ref folderInformation, true))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            return result;
        }

        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            _globalEngine.ErrorCode = errorCode;
            _globalEngine.ErrorDescription = _iSilGetMsg.GetMsg(errorDescription, parameter);
        }
    }
}
