/*
 * Writes timestamped lines to a log file, optionally echoes them to the console, and passes each
 * message on to a chained IMiniLogger. The file writer can be closed with ReleaseLogFile and
 * reopened with AttachLogFile; while it is closed, messages still reach the console and the chain.
 */
using System;
using System.IO;
using ValvoVex.DMZ.Core;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Summary description for MiniLogger.
    /// </summary>
    public class MiniLogger : IMiniLogger
    {
        public MiniLogger(string logpath, IMiniLogger chain) : this(logpath)
        {
            m_chain = chain;
        }

        /// <summary>
        /// Defaults to true, so nothing reaches the console unless a caller sets Silent to false.
        /// </summary>
        private bool m_silent = true;
        public bool Silent
        {
            get { return m_silent; }
            set { m_silent = value; }
        }

        public MiniLogger(string logpath)
        {
            m_path = logpath;
            // FileMode.Create empties any existing log at this path, and FileShare.Read lets
            // others read the file while it is open.
            FileStream fs = new FileStream(m_path,FileMode.Create,FileAccess.Write,FileShare.Read);
            m_sw = new StreamWriter(fs);
        }

        public void AttachLogFile()
        {
            // Append mode keeps the lines written before ReleaseLogFile.
            FileStream fs = new FileStream(m_path,FileMode.Append,FileAccess.Write,FileShare.Read);
            m_sw = new StreamWriter(fs);            
        }

        public void ReleaseLogFile()
        {
            Close();
        }

        public FileInfo CloneLogFile()
        {
            FileInfo source = new FileInfo(m_path);
            // The copy goes to the root of drive C under the same file name, overwriting any
            // earlier copy; it is skipped when the log already lives there.
            FileInfo dest = new FileInfo(@"c:\"+source.Name);
            if (source.FullName != dest.FullName)
                File.Copy(source.FullName,dest.FullName,true);
            return dest;
        }

        public void Log(string msg, params object[] values)
        {
            Log(String.Format(msg,values));
        }

        public void Log(string msg)
        {
            DateTime dt = DateTime.Now;
            // At 09:05:03 and 7 ms the prefix is 09:05:03.007; only the time of day is written.
            String nmsg =
                dt.Hour.ToString().PadLeft(2,'0')
                +":"+dt.Minute.ToString().PadLeft(2,'0')
                +":"+dt.Second.ToString().PadLeft(2,'0')
                +"."+dt.Millisecond.ToString().PadLeft(3,'0')
                +" "+msg;
            if (!m_silent)
                Console.WriteLine(nmsg);
            if (m_sw != null)
            {
                m_sw.WriteLine(nmsg);
                // Flushing each line keeps the file current for readers sharing it.
                m_sw.Flush();
            }
            if (m_chain != null)
            {
                // The chain receives the message without this logger's timestamp.
                m_chain.Log(msg);
            }
        }

        public void Close()
        {
            if (m_sw != null)
            {
                m_sw.Flush();
                m_sw.Close();
                m_sw = null;
            }
        }

        private StreamWriter m_sw;
        private IMiniLogger m_chain;
        string m_path;

        public LogLev Level
        {
            get
            {
                return LogLev.Diag;
            }
            set
            {
                // The level is fixed.
            }
        }

        public void LogMessage(LogLev LogLevel, string Message)
        {
            Log("Transfer: "+LogLevel.ToString()+": "+Message);            
        }
    }
}
