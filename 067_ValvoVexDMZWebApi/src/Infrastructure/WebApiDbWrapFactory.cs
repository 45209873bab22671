/*
 * Supplies SILDBWrap objects by resolving them from the injected IoC container each time
 * GetObjWrap is called.
 */
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    internal class WebApiDbWrapFactory : IDbWrapFactory
    {
        private readonly IIocContainer _container;

        public WebApiDbWrapFactory(IIocContainer container)
        {
            _container = container;
        }

        public SILDBWrap GetObjWrap()
        {
            return _container.GetInstance<SILDBWrap>();
        }
    }
}
