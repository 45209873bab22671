/*
 * Exposes MiniLogger through the DMZ ILogger interface, adding no behavior.
 */
namespace Priveren.Common.Util
{
    public class DMZMiniLogger : MiniLogger, ValvoVex.DMZ.Core.ILogger
    {
        public DMZMiniLogger(string logpath) : base(logpath)
        {
        }
    }
}
