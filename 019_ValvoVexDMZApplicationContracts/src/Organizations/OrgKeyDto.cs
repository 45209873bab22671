using System;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Each value appears twice, as a string and as raw bytes. Nothing in this type keeps the two
    /// forms consistent.
    /// </summary>
    public class OrgKeyDto
    {
        /// <summary>
        /// Gets or sets the key.
        /// </summary>
        /// <value>
        /// The key.
        /// </value>
        public string Key { get; set; }
        /// <summary>
        /// Gets or sets the key bytes.
        /// </summary>
        /// <value>
        /// The key bytes.
        /// </value>
        public byte[] KeyBytes { get; set; }
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets the identifier bytes.
        /// </summary>
        /// <value>
        /// The identifier bytes.
        /// </value>
        public byte[] IdBytes { get; set; }
        /// <summary>
        /// Gets or sets the timestamp.
        /// </summary>
        /// <value>
        /// The timestamp.
        /// </value>
        public DateTime Timestamp { get; set; }
    }
}
