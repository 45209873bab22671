/*
 * Package fields shared by list and detail responses; PackageDetailsModel extends it with body,
 * attachments and recipients. Id is nullable, so a package can be returned without one.
 */
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.WebApi.Models.Users;
using System;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    public class CommonPackagesModel
    {
        public int? Id { get; set; }
        public string MailboxId { get; set; }
        public DateTime SendStamp { get; set; }
        public string ParentId { get; set; }
        public bool DeliveryReceipts { get; set; }
        public int ExpirationHours { get; set; }
        public bool Recalled { get; set; }
        public bool IsNew { get; set; }
        public string Subject { get; set; }
        /// <summary>
        /// Sender is a SimpleUserModel, so it carries that model's Links and ContextData along with
        /// the user fields.
        /// </summary>
        public SimpleUserModel Sender { get; set; }
        public ComposerPackageType ComposerType { get; set; }
        public string DLPViolation { get; set; }
        public bool DLPBlocked { get; set; }
        public SimplePackageClassificationTypeModel PackageClassificationType { get; set; }
    }
}
