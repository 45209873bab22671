using System;
using System.ComponentModel.DataAnnotations;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// A given value must be an ID: a GUID, or letters and digits as the engine makes them (file and
    /// group IDs are numbers, user IDs letters and digits). A missing value passes (RequiredValidator
    /// checks that).
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class GuidValidatorAttribute : ValidationAttribute
    {
        public string Message
        {
            get { return ErrorMessage; }
            set { ErrorMessage = value; }
        }

        public override bool IsValid(object value)
        {
            if (value == null || value is Guid)
            {
                return true;
            }

            Guid guid;
            return Guid.TryParse(value.ToString(), out guid) || Regex.IsMatch(value.ToString(), "^[A-Za-z0-9]+$");
        }
    }
}
