/*
 * Returns a SILDBWrap object for use by callers.
 */
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface IDbWrapFactory
    {
        SILDBWrap GetObjWrap();
    }
}
