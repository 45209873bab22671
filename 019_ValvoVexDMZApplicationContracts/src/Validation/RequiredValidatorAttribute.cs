using System.ComponentModel.DataAnnotations;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// Rejects a missing value; a string must hold more than white space.
    /// </summary>
    [System.AttributeUsage(System.AttributeTargets.Property | System.AttributeTargets.Field)]
    public class RequiredValidatorAttribute : ValidationAttribute
    {
        public string Message
        {
            get { return ErrorMessage; }
            set { ErrorMessage = value; }
        }

        public override bool IsValid(object value)
        {
            var text = value as string;
            return text != null ? !string.IsNullOrWhiteSpace(text) : value != null;
        }
    }
}
