/*
 * Error subtype listing per-field problems; construction sets the type to InvalidParameters and
 * starts an empty Errors list.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Result.Errors
{
    public class InvalidParametersError : Error
    {
        public InvalidParametersError()
        {
            this.Errors = new List<ErrorItem>();
            this.ErrorType = ErrorType.InvalidParameters;
        }

        public List<ErrorItem> Errors { get; set; }
    }
}
