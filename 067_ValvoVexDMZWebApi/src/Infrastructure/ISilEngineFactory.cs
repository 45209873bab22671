/*
 * Returns the global engine bound to a given SILGlobals instance.
 */
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface ISilEngineFactory
    {
        IGlobalEngine GetGlobalEngine(SILGlobals globals);
    }
}
