/*
 * Result of a log settings update, with the resulting settings or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging
{
    public class LogsSettingsUpdateUpdateResult : HasErrorResult
    {
        public LogsSettingsDto LogsSettings { get; set; }
    }
}
