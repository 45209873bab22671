/*
 * A document filter that replaces the document's tag list with a fixed list of 17 tags, discarding
 * any tags already present. Tag order in the document sets the order in which Swagger UI shows
 * operation groups, so this list fixes that order.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Web.Http.Description;
using Swagger.Net;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [ExcludeFromCodeCoverage]
    public class SortByTagsDocumentFilter : IDocumentFilter
    {
        public void Apply(SwaggerDocument swaggerDoc, SchemaRegistry schemaRegistry,
            IApiExplorer apiExplorer)
        {
            // An entry applies to operations only when its name equals their tag string exactly,
            // case included. To add a group or move one, add or reorder an entry here.
            swaggerDoc.tags = new List<Tag>
            {
                new Tag
                {
                    name = "Authentication"
                },
                new Tag
                {
                    name = "Files"
                },
                new Tag
                {
                    name = "Folders"
                },
                new Tag
                {
                    name = "FolderContent"
                },
                new Tag
                {
                    name = "Users"
                },
                new Tag
                {
                    name = "Groups"
                },
                new Tag
                {
                    name = "Packages"
                },
                new Tag
                {
                    name = "Mailboxes"
                },
                new Tag
                {
                    name = "Contacts"
                },
                new Tag
                {
                    name = "Logs"
                },
                new Tag
                {
                    name = "SecuritySettings"
                },
                new Tag
                {
                    name = "MiscellaneousSettings"
                },
                new Tag
                {
                    name = "AdHocTransferSettings"
                },
                new Tag
                {
                    name = "Reports"
                },
                new Tag
                {
                    name = "Organizations"
                },
                new Tag
                {
                    name = "ServerInfo"
                },
                new Tag
                {
                    name = "TransferStatus"
                }
            };
        }
    }
}
