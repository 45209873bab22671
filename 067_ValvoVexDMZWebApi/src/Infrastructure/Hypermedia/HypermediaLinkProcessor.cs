/*
 * Adds hypermedia links to a resource model from the TransitionsTo attributes on its type. Each
 * attribute names a relationship and an operation type. The operation is resolved through the
 * factory, asked whether it applies to this model, and if so turned into a link. That link is
 * stored under the relationship name in the model's Links object. Items of a collection model get
 * the same treatment recursively.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    public class HypermediaLinkProcessor
    {
        private readonly IApiLinkBuilder _apiLinkBuilder;
        private readonly IResourceOperationFactory _operationFactory;

        public HypermediaLinkProcessor(IApiLinkBuilder apiLinkBuilder, IResourceOperationFactory operationFactory)
        {
            _apiLinkBuilder = apiLinkBuilder;
            _operationFactory = operationFactory;
        }

        public void EnhanceResponse(IResourceModel resourceModel)
        {
            // Inherited attributes are included, so a subclass also gets its base type's
            // transitions.
            var attributes = resourceModel.GetType().GetCustomAttributes(typeof(TransitionsToAttribute), true)
                .Cast<TransitionsToAttribute>().ToList();
            // Runs before any link is built, so a repeated relationship fails here with a clear
            // message rather than partway through adding links.
            VerifyDuplicatingRelationships(attributes);

            // Lazy query: operations are created and CanExecute is checked only when AddLinks
            // enumerates it.
            var resourceLinks = attributes
                .Select(attribute =>
                    new
                    {
                        attribute,
                        operation = _operationFactory.Create(attribute.OperationType)
                    })
                .Where(data => data.operation.CanExecute(resourceModel))
                .Select(data => GetLinkFromAttribute(data.attribute, data.operation, resourceModel));

            AddLinks(resourceModel.Links, resourceLinks);

            if (resourceModel is CollectionModel<IResourceModel> collectionModel)
            {
                // Each item is enhanced independently with its own type's attributes.
                collectionModel.Items.ForEach(EnhanceResponse);
            }
        }

        /// <summary>
        /// The link's Name becomes its key in Links and is not serialized itself, because
        /// ResourceLink marks it JsonIgnore.
        /// </summary>
        private ResourceLink GetLinkFromAttribute(TransitionsToAttribute attribute, IResourceOperation operation, IResourceModel resourceModel)
        {
            return new ResourceLink
            {
                Href = operation.GetUrl(_apiLinkBuilder, resourceModel).ToString(),
                Name = attribute.Relationship,
                Method = operation.HttpMethod
            };
        }

        /// <summary>
        /// Groups by relationship name; e.g. first, next, next produces a message listing 'next'.
        /// </summary>
        private static void VerifyDuplicatingRelationships(List<TransitionsToAttribute> attributes)
        {
            var duplicatingRelationships =
                attributes.GroupBy(a => a.Relationship)
                          .Select(g => new { g.Key, Count = g.Count() })
                          .Where(p => p.Count > 1).ToList();

            if (duplicatingRelationships.Count > 0)
            {
                string exceptionData = string.Join(", ", duplicatingRelationships.Select(d => d.Key));
                throw new NotSupportedException($"Duplicate relationships are not allowed. Found following duplicates: '{exceptionData}'");
            }
        }

        /// <summary>
        /// ExpandoObject is written through its dictionary interface; Add throws if a name is
        /// already present, e.g. when the same model is enhanced twice.
        /// </summary>
        private static void AddLinks(ExpandoObject links, IEnumerable<ResourceLink> linksToAdd)
        {
            var linksData = links as IDictionary<string, object>;
            foreach (var link in linksToAdd)
                linksData.Add(link.Name, link);
        }
    }

}
