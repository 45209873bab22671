using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    ///     Defines the <see cref="OrgAddModel" />
    /// </summary>
    public class OrgAddModel
    {
        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        [SwaggerRequired]
        public string Name { get; set; }

        /// <summary>
        ///     Gets or sets the ShortName
        /// </summary>
        public string ShortName { get; set; }

        /// <summary>
        ///     Gets or sets the PassPhrase
        /// </summary>
        [SwaggerRequired]
        public string PassPhrase { get; set; }

        /// <summary>
        ///     Gets or sets the TechName
        /// </summary>
        public string TechName { get; set; }

        /// <summary>
        ///     Gets or sets the TechPhone
        /// </summary>
        public string TechPhone { get; set; }

        /// <summary>
        ///     Gets or sets the TechEmail
        /// </summary>
        public string TechEmail { get; set; }
    }
}
