/*
 * Deletes one file by id through the file engine, with the user's ACL check and a notification
 * both always requested. A failed delete becomes an error on the returned result, built from the
 * code and text held by the global engine.
 */
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class DeleteFileHandler : IRequestHandler<FileRequest, HasErrorResult>
    {
        private readonly IFileEngine fileEngine;
        private readonly IGlobalEngine globalEngine;

        public DeleteFileHandler(IFileEngine fileEngine,
            IGlobalEngine globalEngine)
        {
            this.fileEngine = fileEngine;
            this.globalEngine = globalEngine;
        }

        public HasErrorResult Handle(FileRequest request)
        {
            HasErrorResult deleteResult = new HasErrorResult();
            bool shouldCheckACLForUser = true;
            bool shouldSendNotification = true;

            // A false return is the only failure signal; the code and description are then read
            // from globalEngine.
            if (!fileEngine.FileDelete(request.Id, shouldSendNotification, shouldCheckACLForUser))
            {
                deleteResult.SetError(GetErrorType(globalEngine.ErrorCode), globalEngine.ErrorDescription, globalEngine.ErrorCode);
            }
            return deleteResult;
        }

        private static ErrorType GetErrorType(int errorCode)
        {
            // Only code 2020 is reported as Permission; every other code, including 0, becomes
            // Other.
            ErrorType errorType = ErrorType.Other;

            if (errorCode == 2020)
            {
                errorType = ErrorType.Permission;
            }
            return errorType;
        }
    }
}
