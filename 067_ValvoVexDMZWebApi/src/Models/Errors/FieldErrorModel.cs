/*
 * One field's validation failure: the field name, the rejected value and the message.
 */
namespace ValvoVex.DMZ.WebApi.Models.Errors
{
    public class FieldErrorModel
    {
        public string Field { get; set; }
        public string Rejected { get; set; }
        public string Message { get; set; }
    }
}
