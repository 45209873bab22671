/*
 * Error body that adds a list of field errors; the list is created empty and, having no setter, is
 * filled in place.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Models.Errors
{
    public sealed class UnprocessableEntityErrorModel : ErrorModel
    {
        public List<FieldErrorModel> Errors { get; } = new List<FieldErrorModel>();
    }
}
