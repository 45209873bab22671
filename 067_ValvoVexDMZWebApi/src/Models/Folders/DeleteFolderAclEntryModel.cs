/*
 * Plain data model holding an ACL entry type and id, a link bag whose members are added at run
 * time, and context objects keyed by type.
 */
using System.Collections.Generic;
using System.Dynamic;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
	public class DeleteFolderAclEntryModel : IResourceModel
	{
		/// <summary>
		/// Nullable, so an absent type stays null instead of defaulting to the enum's zero value.
		/// </summary>
		public FolderAclEntryTypeEnum? Type { get; set; }
		public string Id { get; set; }

		/// <summary>
		/// Get-only, so links go onto this one instance and the object itself cannot be replaced.
		/// </summary>
		public ExpandoObject Links { get; } = new ExpandoObject();

		public Dictionary<System.Type, object> ContextData { get; set; } = new Dictionary<System.Type, object>();
	}
}
