using System;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    /// <summary>
    /// Defines a factory for resource operations.
    /// </summary>
    public interface IResourceOperationFactory
    {
        /// <summary>
        /// Creates a resource operations of the given type.
        /// </summary>
        /// <param name="operationType">The operation type, must be a type that implements <see cref="IResourceOperation"/></param>
        IResourceOperation Create(Type operationType);
    }
}
