/*
 * Routes library logging to a debug-level log file in the temp directory, then opens a non-pooled
 * database connection through DbConn using the system database settings. The resulting open
 * connection becomes the base class's m_wsconn, which every IpsConnection query helper then uses.
 */
using Priveren.Common.Util;
using ValvoVex.DMZ.Core;
using System.IO;

namespace Priveren.Common.Database
{
    public class DMZConnection : IpsConnection
    {
        private ValvoVex.DMZ.Core.DbConn m_techconn = null;
        public override void Connect()
        {
            string tempLog = Path.Combine(Path.GetTempPath(), "ValvoVexTransfer_DB.log");
            CommonLog x = new CommonLog();
            x.SetLogFile(tempLog);
            x.Level = LogLev.DEBUG_LEVEL;
            LogUtility.Logger = x;

            // Connect throws SimpleException if the underlying connection is not in the Open state
            // after connecting.
            ValvoVex.DMZ.Core.DbConn conn = new ValvoVex.DMZ.Core.DbConn(SystemSettings.DatabaseSettings());
            conn.ConnectNonPool();
            m_wsconn = conn.TrueConnection;
            if (m_wsconn.State != System.Data.ConnectionState.Open)
                throw new SimpleException("Unable to connect to Transfer");
        }

        public override void Dispose()
        {
            if (m_techconn != null)
                m_techconn.Dispose();
            base.Dispose();
        }
    }
}
