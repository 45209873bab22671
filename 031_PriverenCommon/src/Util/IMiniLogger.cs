/*
 * Declares a logger contract: plain and formatted messages, a silent switch, and log-file close,
 * release, reattach and copy.
 */
using System.IO;

namespace Priveren.Common.Util
{
    public interface IMiniLogger
    {
        bool Silent { get; set; }
        void Log(string msg, params object[] values);
        void Log(string msg);
        void Close();
        void ReleaseLogFile();
        void AttachLogFile();
        FileInfo CloneLogFile();
    }
}
