/*
 * Hands out the global engine by resolving SILEngine from the injected IoC container on each call.
 */
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
  public class SilEngineFactory : ISilEngineFactory
  {
    private readonly IIocContainer _container;

    public SilEngineFactory(IIocContainer container)
    {
      _container = container;
    }

    public IGlobalEngine GetGlobalEngine(SILGlobals globals)
    {
      return _container.GetInstance<SILEngine>();
    }
  }
}
