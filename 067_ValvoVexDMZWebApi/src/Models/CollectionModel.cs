/*
 * Abstract base for list responses, holding the items in a List<T> that is created with the
 * object; the property is get-only, so callers fill that list instead of replacing it.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Models
{
    public abstract class CollectionModel<T>
    {
        public List<T> Items { get; } = new List<T>();
    }
}
