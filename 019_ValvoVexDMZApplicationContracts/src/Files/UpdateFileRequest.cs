using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Partial update of a file: it renames when Name is given and changes the "new" mark when
    /// IsNew is set.
    /// </summary>
    public class UpdateFileRequest : FileRequest
    {
        public UpdateFileRequest()
        {
        }

        public UpdateFileRequest(string id)
            : base(id)
        {
        }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        [RegexValidator(
            Pattern = "^[^<>\\|:\"?*]*$",
            Message = Messages.InvalidFilename)]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets whether file should be marked as new.
        /// </summary>
        /// <value>The is new flag.</value>
        public bool? IsNew { get; set; }

        /// <summary>
        /// A null, empty or whitespace-only name means the file is not renamed.
        /// </summary>
        public bool ShouldRename()
        {
            return !string.IsNullOrWhiteSpace(this.Name);
        }

        public bool ShouldChangeIsNew()
        {
            return this.IsNew.HasValue;
        }

        /// <summary>
        /// False when neither a change of name nor a change of the mark was supplied.
        /// </summary>
        public bool HasFieldsToUpdate()
        {
            return this.ShouldRename() || this.ShouldChangeIsNew();
        }
    }
}
