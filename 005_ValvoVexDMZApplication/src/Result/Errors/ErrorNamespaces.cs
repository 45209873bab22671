// Namespaces the handlers import with nothing of their own used from them here.
namespace ValvoVex.DMZ.Application.Contracts.Result.Features
{
}

namespace ValvoVex.DMZ.Application.Contracts.Paging
{
}

namespace ValvoVex.DMZ.Application.Contracts.Engine.CurUser
{
}

namespace ValvoVex.DMZ.SILText
{
}
