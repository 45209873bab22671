/*
 * Full package view that adds body, attachments, recipients and download limits to the shared
 * package fields.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.WebApi.Models.Files;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    public class PackageDetailsModel : CommonPackagesModel
    {
        /// <summary>
        /// Unlike the request model's nullable flag, this is a plain bool, so it is always present
        /// in the response.
        /// </summary>
        public bool IsSecureBody { get; set; }
        public List<SimpleFileResourceModel> Attachments { get; set; }
        public string Body { get; set; }
        public int MaxAttachDownloads { get; set; }
        public List<Recipient> Recipients { get; set; }
        public NoReplyEnum NoReply { get; set; }
    }
}
