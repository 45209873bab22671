using System.Web.Http;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Patch model for package move operation
    /// </summary>
    public class PackageMovePatchModel : PatchModelBase
    {

        /// <summary>
        /// Gets or sets id of the Package that will be modified
        /// </summary>
        [HttpBindRequired]
        public string PackageId { get; set; }

        /// <summary>
        /// Gets or sets id of the Mailbox where Package will be moved
        /// </summary>
        /// <remarks>
        /// If specified package will be moved to the provided Mailbox, otherwise to the default one.
        /// </remarks>
        public string MailboxId { get; set; }
    }
}
