using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The engines the request handlers use, each made on first use, and the mailboxes.</summary>
    public partial class SILEngine : IGlobalEngine
    {
        private SILMsgEngine m_msgEngine;
        private SILReportEngine m_reportEngine;
        private SILPublicLinkEngine m_publicLinkEngine;
        private SILUserGroupEngine m_userGroupEngine;
        private PasswordAgingPolicyEngine m_passwordAgingPolicyEngine;
        private SILFileUploadDownloadEngine m_fileUploadDownloadEngine;
        private MailboxEngine m_mailboxes;

        public SILMsgEngine msgEngine => m_msgEngine ?? (m_msgEngine = new SILMsgEngine(this, m_globs));
        public SILReportEngine reportEngine => m_reportEngine ?? (m_reportEngine = new SILReportEngine(this, m_globs));
        public SILPublicLinkEngine publicLinkEngine => m_publicLinkEngine ?? (m_publicLinkEngine = new SILPublicLinkEngine(this, m_globs));
        public SILUserGroupEngine userGroupEngine => m_userGroupEngine ?? (m_userGroupEngine = new SILUserGroupEngine(this, m_globs));
        public PasswordAgingPolicyEngine passwordAgingPolicyEngine => m_passwordAgingPolicyEngine ?? (m_passwordAgingPolicyEngine = new PasswordAgingPolicyEngine(m_globs, this));
        public SILFileUploadDownloadEngine fileUploadDownloadEngine => m_fileUploadDownloadEngine ?? (m_fileUploadDownloadEngine = new SILFileUploadDownloadEngine(this, m_globs));

        /// <summary>The engine that reads system-wide settings (the scanner settings): this engine itself.</summary>
        public SILEngine sysEngine => this;

        private MailboxEngine Mailboxes => m_mailboxes ?? (m_mailboxes = new MailboxEngine(this, m_globs));

        public List<MailboxDto> MailboxListForUser(string userId) => Mailboxes.ListForUser(userId);

        public MailboxDto GetMailboxDetails(string mailboxId) => Mailboxes.GetDetails(mailboxId);

        public bool MailboxEmptyTrash() => Mailboxes.EmptyTrash();
    }
}
