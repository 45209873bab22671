using System;

namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// Marks a property whose validation messages are not shown to the caller.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class HideValidatorMessageAttribute : Attribute
    {
    }
}
