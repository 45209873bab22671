using ValvoVex.DMZ.Application.Contracts.Downloads;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Downloads {

 public class DownloadValidateHandler : IRequestHandler<DownloadValidateRequest, DownloadValidateResult> {

  // Constructors
  public DownloadValidateHandler(IFileUploadDownloadEngine fileUploadDownloadEngine, IGlobalEngine globalEngine, SILGlobals globals) {
   _fileUploadDownloadEngine = fileUploadDownloadEngine;
   _globalEngine = globalEngine;
   _globals = globals;
  }

  // Handlers
  public DownloadValidateResult Handle(DownloadValidateRequest request) {
   var result = new DownloadValidateResult();

   // Check for a legacy download or Fast Download
   if (!string.IsNullOrEmpty(request.DownloadId))
    _fileUploadDownloadEngine.ValidateDownload(request.DownloadId, request.Hash, _globals.AgentBrand, _globals.AgentVersion);
   else
    _fileUploadDownloadEngine.ValidateDownload(request.FileId, request.LogId, request.Hash, _globals.AgentBrand, _globals.AgentVersion);

   // Success is judged only by the engine's error code set during ValidateDownload.
   switch (_globalEngine.ErrorCode) {
    case 0:
     result.IsHashMatched = true;
     break;

    // Error 3601 is a hash mismatch, reported as a normal result rather than an error.
    case 3601:
     // Hash mismatch gets a successful result with the IsHashMatched flag set
     result.IsHashMatched = false;
     break;

    default:
     // Codes absent from ErrorCodeMap are passed to SetError without a mapping.
     result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, ErrorCodeMap);
     break;
   }

   return result;
  }

  // Maps internal error codes to abstract Application level errors
  private static readonly Dictionary<int, ErrorType> ErrorCodeMap = new Dictionary<int, ErrorType> {

   // Thrown when the agent sends a malformed request
   { 3982, ErrorType.BadRequest },

   // List of possible errors if a transfer doesn't pass a security check.
   { 3983, ErrorType.Forbidden },
   { 3984, ErrorType.Forbidden },
   { 2020, ErrorType.BadRequest }
  };
  #region Private fields ..............................................................................
  private readonly IFileUploadDownloadEngine _fileUploadDownloadEngine;
  private readonly IGlobalEngine _globalEngine;
  private readonly SILGlobals _globals;
  #endregion
 }
}
