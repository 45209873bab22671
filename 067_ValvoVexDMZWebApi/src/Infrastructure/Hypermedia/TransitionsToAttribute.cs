/*
 * Repeatable class attribute pairing a link relationship name with the operation type that decides
 * on and builds that link.
 */
using System;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public class TransitionsToAttribute : Attribute
    {
        public TransitionsToAttribute(string relationship, Type operationType)
        {
            Relationship = relationship;
            OperationType = operationType;
        }

        public string Relationship { get; }

        public Type OperationType { get; }
    }

}
