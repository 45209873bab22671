/*
 * Writes lines stamped with the time of day to a file, flushing after each one; the constructor
 * opens the file and Close ends its use.
 */
using System;
using System.IO;
using ValvoVex.DMZ.Core;

namespace MyToMS
{
    public class MiniLogger
    {
        private StreamWriter m_sw;

        public MiniLogger(string logpath)
        {
            m_sw = new StreamWriter(logpath);
        }

        public void Log(string msg, params object[] values)
        {
            // Formats with String.Format, so braces in msg are treated as placeholders.
            Log(String.Format(msg, values));
        }

        public void Log(string msg)
        {
            DateTime n = DateTime.Now;
            ConsoleWindow c = new ConsoleWindow();

            // Zero-padding gives a fixed-width stamp, e.g. 9:05:03.7 becomes "09:05:03.007".
            m_sw.WriteLine(n.Hour.ToString().PadLeft(2, '0') +
                ":" + n.Minute.ToString().PadLeft(2, '0') +
                ":" + n.Second.ToString().PadLeft(2, '0') + "." +
                n.Millisecond.ToString().PadLeft(3, '0') + " " + msg);
            // Flushing here makes each line reach the file without waiting for Close.
            m_sw.Flush();
        }

        public void Close()
        {
            m_sw.Close();
        }
    }
}
