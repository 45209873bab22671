using System;
using System.ComponentModel.DataAnnotations;
using System.Globalization;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// A given value must be a whole number. A missing value passes.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class IntValidatorAttribute : ValidationAttribute
    {
        public string Message
        {
            get { return ErrorMessage; }
            set { ErrorMessage = value; }
        }

        public override bool IsValid(object value)
        {
            if (value == null)
            {
                return true;
            }

            long number;
            return long.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out number);
        }
    }
}
