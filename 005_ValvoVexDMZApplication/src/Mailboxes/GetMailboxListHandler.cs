/*
 * Lists the current user's mailboxes from the global engine, ordered by OrderIndex. A null reply
 * from the engine is treated as failure and is turned into an error built from the engine's last
 * error code and description.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Mailboxes
{
  public class GetMailboxListHandler : IRequestHandler<GetMailboxListRequest, GetMailboxListResult>
  {
    private readonly IGlobalEngine _globalEngine;
    private readonly ICurrentUser _currentUser;

    /// <summary>
    /// Engine error code 2020 is reported as ErrorType.Hacking; SetError gets this map to classify
    /// the code it is given.
    /// </summary>
    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      { 2020, ErrorType.Hacking }
    };

    public GetMailboxListHandler(IGlobalEngine globalEngine, ICurrentUser currentUser)
    {
      _globalEngine = globalEngine;
      _currentUser = currentUser;
    }

    public GetMailboxListResult Handle(GetMailboxListRequest request)
    {
      var result = new GetMailboxListResult();
      var mailboxes = _globalEngine.MailboxListForUser(_currentUser.ID);

      // Only null counts as failure; an empty list is a successful result with no mailboxes.
      if (mailboxes == null)
      {
        result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
      }
      else
      {
        // OrderBy is a stable sort, so mailboxes with equal OrderIndex keep the order the engine
        // returned.
        result.Mailboxes = mailboxes.OrderBy(m => m.OrderIndex).ToList();
      }

      return result;
    }
  }
}
