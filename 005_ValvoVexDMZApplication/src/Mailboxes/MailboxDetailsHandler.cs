/*
 * Fetches one mailbox's details from the global engine. Both a null reply and any thrown exception
 * become an Error of type Hacking that carries the engine's current error code and description.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using OriginalError = ValvoVex.DMZ.Application.Contracts.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Mailboxes
{
  public class MailboxDetailsHandler : IRequestHandler<MailboxInfoRequest, MailboxDetailsResult>
  {
    private readonly IGlobalEngine _globalEngine;

    public MailboxDetailsHandler(IGlobalEngine globalEngine)
    {
      _globalEngine = globalEngine;
    }

    public MailboxDetailsResult Handle(MailboxInfoRequest request)
    {
      var result = new MailboxDetailsResult();
      try
      {
        var mailboxDetails = _globalEngine.GetMailboxDetails(request.Id);
        if (mailboxDetails != null)
        {
          result.Mailbox = mailboxDetails;
        }
        else
        {
          // The null case and the exception case below build the same error, so a caller cannot
          // tell which one happened.
          result.Error = SetError();
        }
      }
      catch (Exception)
      {
        result.Error = SetError();
      }

      return result;
    }

    /// <summary>
    /// Reads ErrorCode and ErrorDescription from the engine when it is called, so it has to run
    /// right after the failing engine call to report that call's error.
    /// </summary>
    private OriginalError SetError()
    {
      return new OriginalError
      {
        ErrorCode = _globalEngine.ErrorCode,
        Description = _globalEngine.ErrorDescription,
        ErrorType = ErrorType.Hacking
      };
    }
  }
}
