namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Request to modify an existing package
    /// </summary>
    public class UpdatePackageRequest : PackageRequest
    {
        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="PackageDto"/> is recalled.
        /// </summary>
        /// <value>
        ///   <c>true</c> if recalled; otherwise, <c>false</c>.
        /// </value>
        /// <remarks>
        /// The bool? on this property is because it is only effective when a user sends the value over the wire. 
        /// When it is non-existant, the request should be a no-op (do not change).
        /// </remarks>
        public bool? Recalled { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is new; otherwise, <c>false</c>.
        /// </value>
        /// <remarks>
        /// The bool? on this property is because it is only effective when a user sends the value over the wire. 
        /// When it is non-existant, the request should be a no-op (do not change).
        /// </remarks>
        public bool? IsNew { get; set; }
        
        /// <summary>
        /// Tests only whether a value was sent, not whether it is true. A false value still counts
        /// and means the change should be applied.
        /// </summary>
        public bool ShouldRecall() => this.Recalled.HasValue;
        /// <summary>
        /// As with Recalled, the presence of a value decides the change, not the value itself.
        /// </summary>
        public bool ShouldChangeIsNew() => this.IsNew.HasValue;
        
        /// <summary>
        /// When this is false, neither field was sent and the request should change nothing.
        /// </summary>
        public bool HasFieldsToUpdate() => this.ShouldRecall() || this.ShouldChangeIsNew();
    }
}
