/*
 * Resolves resource operations from the IoC container by type and insists the result implements
 * IResourceOperation.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.IoC;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    public class ResourceOperationFactory : IResourceOperationFactory
    {
        private readonly IIocContainer _container;

        public ResourceOperationFactory(IIocContainer container)
        {
            _container = container;
        }

        public IResourceOperation Create(Type operationType)
        {
            // If the container returns an object that is not an IResourceOperation, the as-cast
            // gives null and the check below throws.
            var instance = _container.GetInstance(operationType) as IResourceOperation;

            if (instance == null)
                throw new InvalidOperationException("Resource operation should inherit IResourceOperation interface.");
            
            return instance;
        }
    }

}
