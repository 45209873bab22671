/*
 * Request to check a hash against a download, identified either by a download id or by a file id
 * plus a log id. Each constructor fills one of these two schemes and leaves the other scheme's
 * properties at their defaults. Validator attributes mark FileId, LogId and Hash.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Downloads
{
    public class DownloadValidateRequest : IRequest
    {
        public DownloadValidateRequest()
        {
        }

        /// <summary>
        /// Download-id form: FileId stays null and LogId stays 0.
        /// </summary>
        public DownloadValidateRequest(string downloadId, string hash)
        {
            this.DownloadId = downloadId;
            this.Hash = hash;
        }

        /// <summary>
        /// File-and-log form: DownloadId stays null.
        /// </summary>
        public DownloadValidateRequest(string fileId, long logId, string hash)
        {
            this.FileId = fileId;
            this.LogId = logId;
            this.Hash = hash;
        }

        public string DownloadId { get; set; }

        [GuidValidator(Message = Messages.IncorrectFields)]
        public string FileId { get; set; }

        [IntValidator(Message = Messages.IncorrectFields)]
        public long LogId { get; set; }

        [RequiredValidator(Message = Messages.IncorrectFields)]
        public string Hash { get; set; }
    }
}
