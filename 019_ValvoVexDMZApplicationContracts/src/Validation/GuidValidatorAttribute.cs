using System;
using System.ComponentModel.DataAnnotations;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// A given value must be a GUID. A missing value passes (RequiredValidator checks that).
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
            return Guid.TryParse(value.ToString(), out guid);
        }
    }
}
