/*
 * Type-keyed context storage on resource models, holding at most one value per type.
 */
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public static class ResourceModelExtensions
    {
        public static T ContextData<T>(this IResourceModel model)
        {
            // Throws when ContextData is still null or nothing was stored for T.
            return (T) model.ContextData[typeof(T)];
        }

        public static void AddContextData<T>(this IResourceModel model, T data)
        {
            // Created on first write, so reads before any write fail.
            if (model.ContextData == null)
            {
                model.ContextData = new Dictionary<Type, Object>();
            }

            // A second value of the same type replaces the first.
            model.ContextData[typeof(T)] = data;
        }
    }
}
