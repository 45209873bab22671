using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Standard request for file methods
    /// </summary>
    public class FileRequest : IIdRequest<string>
    {
        public FileRequest()
        {
        }

        public FileRequest(string id)
        {
            this.Id = id;
        }

        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>The identifier.</value>
        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string Id { get; set; }
    }
}
