/*
 * Input for updating log aging: the retention value and whether logs are archived, mirroring
 * LogsSettingsDto.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging
{
    public class LogsSettingsUpdateRequest : IRequest
    {
        public int LogRetention { get; set; }
        public bool ArchiveLogs { get; set; }
    }
}
