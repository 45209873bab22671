using System;
using System.Collections.Generic;
using System.Data;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// SAML messages this site sent and awaits an answer to (samlmsgs), and the SAML sessions an
    /// identity provider's logout names.
    /// </summary>
    public partial class SILEngine
    {
        private SILSessionEngine m_sessionEngine;

        public SILSessionEngine sessionEngine => m_sessionEngine ?? (m_sessionEngine = new SILSessionEngine(m_globs));

        /// <summary>
        /// Keeps the ID and type of a SAML message sent, with its expiry (MinValue: the time sent);
        /// TableCleanup deletes it an hour after that.
        /// </summary>
        public bool SAMLSaveMessageReference(string messageId, int type, DateTime expires)
        {
            ClearError();
            return SamlExec("INSERT INTO samlmsgs (MessageID, ExpireTime, MessageType) VALUES (@m, @e, @t)",
                new Dictionary<string, object> { { "@m", messageId ?? string.Empty }, { "@e", expires == DateTime.MinValue ? DateTime.Now : expires }, { "@t", type } });
        }

        /// <summary>True when a SAML message of that ID and type was sent and is still kept.</summary>
        public bool SAMLMessageReferenceExists(string messageId, int type, bool reserved)
        {
            ClearError();
            DbConn conn = m_globs.objWrap.Connection;
            if (conn == null || string.IsNullOrEmpty(messageId))
                return false;
            DataSet ds = conn.DoRead_DS("SELECT COUNT(*) FROM samlmsgs WHERE MessageID=@m AND MessageType=@t",
                new Dictionary<string, object> { { "@m", messageId }, { "@t", type } }, out string reason);
            return string.IsNullOrEmpty(reason) && ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0 &&
                Convert.ToInt64(ds.Tables[0].Rows[0][0]) > 0;
        }

        public bool SAMLDeleteMessageReference(string messageId, int type)
        {
            ClearError();
            return SamlExec("DELETE FROM samlmsgs WHERE MessageID=@m AND MessageType=@t",
                new Dictionary<string, object> { { "@m", messageId ?? string.Empty }, { "@t", type } });
        }

        /// <summary>
        /// The sessions signed on through that identity provider for the name (and session indexes).
        /// The schema records no SAML session of a sign-on, so there are none.
        /// </summary>
        public IEnumerable<string> SAMLFindSAMLSessions(string idpId, string nameId, List<string> sessionIndexes) => new List<string>();

        private bool SamlExec(string sql, Dictionary<string, object> parameters)
        {
            DbConn conn = m_globs.objWrap.Connection;
            if (conn == null)
            {
                SetError(ErrDatabaseSAML, "No database connection");
                return false;
            }
            if (!conn.DoExec(sql, parameters, out string reason))
            {
                SetError(ErrDatabaseSAML, "Database error: " + reason);
                return false;
            }
            return true;
        }

        private const int ErrDatabaseSAML = 2002;
    }
}
