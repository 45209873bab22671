/*
 * Returns one group beside the base error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GetGroupResult : HasErrorResult
    {
        public GroupDto Group { get; set; }
    }
}
