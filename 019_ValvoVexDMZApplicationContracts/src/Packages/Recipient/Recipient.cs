namespace ValvoVex.DMZ.Application.Contracts.Packages.Recipient
{
    /// <summary>
    /// Data structure to hold information about a package recipient
    /// </summary>
    public class Recipient
    {
        /// <summary>
        /// The type of this recipient.
        /// <para>Enumeration of <see cref="RecipientType"/></para>
        /// </summary>
        public RecipientType Type { get; set; }
        /// <summary>
        /// The role for the recipient
        /// <para>Enumeration of <see cref="RecipientRole"/></para>
        /// </summary>
        public RecipientRole Role { get; set; }
        /// <summary>
        /// A way to identify the recipient
        /// </summary>
        public string Identifier { get; set; }
        /// <summary>
        /// Human readable name of the recipient.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Formats the recipient as Role:Type:Identifier, with the enums written by name. For
        /// example a To user "jd" might read "To:User:jd".
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}:{1}:{2}", Role, Type, Identifier);
        }
    }
}
