using System.Web;

namespace ValvoVex.DMZ.WebApi.Models.Groups
{
    /// <summary>
    ///     Defines the <see cref="GroupModel" />
    /// </summary>
    public class GroupModel : BaseGroupModel
    {
        /// <summary>
        ///     Gets or sets the Id
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        ///     Gets or sets the MembersCount
        /// </summary>
        public int MembersCount { get; set; }
    }
}
