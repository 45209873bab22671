/*
 * Empties the trash through the global engine. A false return is reported as an error on a
 * HasErrorResult, and a true return gives a result with no error.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Mailboxes
{
  public class MailboxesTrashHandler : IRequestHandler<MailboxesTrashRequest, HasErrorResult>
  {
    private readonly IGlobalEngine _engine;

    /// <summary>
    /// Static, so one map is shared by every handler instance; engine code 100 is classified as
    /// ErrorType.OK.
    /// </summary>
    private static readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>()
    {
      {100, ErrorType.OK},
    };

    public MailboxesTrashHandler(IGlobalEngine engine)
    {
      _engine = engine;
    }
    
    public HasErrorResult Handle(MailboxesTrashRequest request)
    {
      var result = new HasErrorResult();
      // The engine signals failure only through this boolean, and the details are read from its
      // ErrorCode and ErrorDescription afterwards.
      if (!_engine.MailboxEmptyTrash())
      {
        result.SetError(_engine.ErrorCode, _engine.ErrorDescription, _errorCodeMap);
      }

      return result;
    }
  }
}
