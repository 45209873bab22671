/*
 * Returns the messages of one mailbox as package DTOs. It first runs the injected mailbox-details
 * handler on the same id, which acts as a gate. If that lookup fails, its error is passed back and
 * no messages are read. Otherwise the message engine supplies the message info, which is mapped to
 * DTOs with AutoMapper.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Mailboxes
{
  public class GetMailboxContentHandler : IRequestHandler<GetMailboxContentRequest, GetMailboxContentResult>
  {
    private readonly IMsgEngine _msgEngine;
    private readonly IRequestHandler<MailboxInfoRequest, MailboxDetailsResult> _mailboxInfoHandler;

    public GetMailboxContentHandler(IMsgEngine msgEngine, 
      IRequestHandler<MailboxInfoRequest, MailboxDetailsResult> mailboxInfoHandler)
    {
      _msgEngine = msgEngine;
      _mailboxInfoHandler = mailboxInfoHandler;
    }
    
    public GetMailboxContentResult Handle(GetMailboxContentRequest request)
    {
      var mailboxInfoRequest = new MailboxInfoRequest { Id = request.Id };
      // The details result is used only for its success flag and error, so this check alone
      // decides whether messages are fetched.
      var mailboxDetails = _mailboxInfoHandler.Handle(mailboxInfoRequest);
      if (!mailboxDetails.IsSuccessful)
      {
        return new GetMailboxContentResult
        {
          Error = mailboxDetails.Error
        };
      }
      
      var outCollectionInfo = new OutCollectionInfo();
      // Messages are sorted by SendStamp, and the page comes from SILUserUtil.CurrPackagePage
      // rather than from the request, so the same request can return different pages depending on
      // that state.
      var mailboxMsgInfo = _msgEngine.MsgGetMessagesInfo(request.Id, ref outCollectionInfo, CollectionSortFields.SendStamp, true, 
        SILUserUtil.CurrPackagePage);
      
      // Uses the static AutoMapper Mapper, so a SILMsgInfo-to-PackageDto mapping must be
      // configured before this handler runs.
      var packages = Mapper.Map<List<SILMsgInfo>, List<PackageDto>>(mailboxMsgInfo);
      
      return new GetMailboxContentResult
      {
        Packages = packages
      };
    }
  }
}
