/*
 * Partial update of a folder's name, description and access inheritance, where null properties are
 * left out of the change. The checks split these into two groups, and HasFieldsToUpdate is true
 * when either group has input.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class UpdateFolderRequest : FolderRequest
    {
        public UpdateFolderRequest()
        {
        }

        public UpdateFolderRequest(int id) : base(id)
        {
        }

        public string Name { get; set; }
        public string Description { get; set; }

        public bool? InheritAccess { get; set; }

        /// <summary>
        /// One non-null field selects the whole group, so Name set with Description null still
        /// returns true.
        /// </summary>
        public bool ShouldChangeDefaultInformation()
        {
            return Name != null || Description != null;
        }

        public bool ShouldChangeInheritAccess()
        {
            return InheritAccess.HasValue;
        }

        public bool HasFieldsToUpdate()
        {
            return ShouldChangeDefaultInformation() || ShouldChangeInheritAccess();
        }
    }
}
