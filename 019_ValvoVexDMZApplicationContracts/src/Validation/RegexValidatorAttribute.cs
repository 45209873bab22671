using System;
using System.ComponentModel.DataAnnotations;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// A given value must match Pattern. A missing value passes.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class RegexValidatorAttribute : ValidationAttribute
    {
        public string Pattern { get; set; }

        public string Message
        {
            get { return ErrorMessage; }
            set { ErrorMessage = value; }
        }

        public override bool IsValid(object value)
        {
            return value == null || Regex.IsMatch(value.ToString(), Pattern);
        }
    }
}
