using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;

namespace Swagger.Net
{
    /// <summary>
    /// JSON schemas of .NET types: simple types and enums inline, arrays by their item schema,
    /// classes once each under "definitions" (by type name, generic arguments in brackets) and
    /// referred to by $ref. Schema filters run on each class schema as it is made.
    /// </summary>
    public class SchemaRegistry
    {
        private readonly IDictionary<Type, Func<Schema>> _customMappings;
        private readonly IEnumerable<ISchemaFilter> _schemaFilters;
        private readonly Func<Type, string> _documentation;
        private readonly Func<PropertyInfo, string> _propertyDocumentation;
        private readonly Dictionary<Type, string> _ids = new Dictionary<Type, string>();

        public SchemaRegistry(IDictionary<Type, Func<Schema>> customMappings, IEnumerable<ISchemaFilter> schemaFilters, Func<Type, string> documentation, Func<PropertyInfo, string> propertyDocumentation)
        {
            _propertyDocumentation = propertyDocumentation ?? (p => null);
            _customMappings = customMappings ?? new Dictionary<Type, Func<Schema>>();
            _schemaFilters = schemaFilters ?? Enumerable.Empty<ISchemaFilter>();
            _documentation = documentation ?? (t => null);
            Definitions = new Dictionary<string, Schema>();
        }

        public IDictionary<string, Schema> Definitions { get; }

        public Schema GetOrRegister(Type type)
        {
            if (_customMappings.TryGetValue(type, out Func<Schema> mapped))
            {
                return mapped();
            }

            Type underlying = Nullable.GetUnderlyingType(type);
            if (underlying != null)
            {
                return GetOrRegister(underlying);
            }

            if (type.IsEnum)
            {
                return new Schema { type = "string", @enum = Enum.GetNames(type).Cast<object>().ToList() };
            }

            Schema simple = SimpleSchema(type);
            if (simple != null)
            {
                return simple;
            }

            Type dictionaryValue = DictionaryValueType(type);
            if (dictionaryValue != null)
            {
                return new Schema { type = "object", additionalProperties = GetOrRegister(dictionaryValue) };
            }

            Type item = ItemType(type);
            // A type that enumerates itself (JToken) is described as an object, not as an endless array.
            if (item != null && item != type)
            {
                return new Schema { type = "array", items = GetOrRegister(item) };
            }

            if (type == typeof(object))
            {
                return new Schema { type = "object" };
            }

            if (!_ids.TryGetValue(type, out string id))
            {
                id = SchemaId(type);
                _ids.Add(type, id);
                var schema = new Schema { type = "object", description = _documentation(type), properties = new Dictionary<string, Schema>() };
                Definitions[id] = schema;
                foreach (PropertyInfo property in type.GetProperties(BindingFlags.Public | BindingFlags.Instance))
                {
                    if (property.GetIndexParameters().Length > 0 || property.GetCustomAttribute<JsonIgnoreAttribute>() != null)
                    {
                        continue;
                    }
                    string name = property.GetCustomAttribute<JsonPropertyAttribute>()?.PropertyName ?? CamelCase(property.Name);
                    Schema propertySchema = GetOrRegister(property.PropertyType);
                    if (propertySchema.@ref == null)
                    {
                        propertySchema.description = _propertyDocumentation(property);
                    }
                    schema.properties[name] = propertySchema;
                }
                foreach (ISchemaFilter filter in _schemaFilters)
                {
                    filter.Apply(schema, this, type);
                }
            }
            return new Schema { @ref = "#/definitions/" + id };
        }

        internal static Schema SimpleSchema(Type type)
        {
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.String:
                case TypeCode.Char:
                    return new Schema { type = "string" };
                case TypeCode.Boolean:
                    return new Schema { type = "boolean" };
                case TypeCode.Byte:
                case TypeCode.SByte:
                case TypeCode.Int16:
                case TypeCode.UInt16:
                case TypeCode.Int32:
                    return new Schema { type = "integer", format = "int32" };
                case TypeCode.UInt32:
                case TypeCode.Int64:
                case TypeCode.UInt64:
                    return new Schema { type = "integer", format = "int64" };
                case TypeCode.Single:
                    return new Schema { type = "number", format = "float" };
                case TypeCode.Double:
                case TypeCode.Decimal:
                    return new Schema { type = "number", format = "double" };
                case TypeCode.DateTime:
                    return new Schema { type = "string", format = "date-time" };
            }
            if (type == typeof(Guid))
            {
                return new Schema { type = "string", format = "uuid" };
            }
            if (type == typeof(DateTimeOffset))
            {
                return new Schema { type = "string", format = "date-time" };
            }
            if (type == typeof(TimeSpan) || type == typeof(Uri))
            {
                return new Schema { type = "string" };
            }
            if (type == typeof(byte[]))
            {
                return new Schema { type = "string", format = "byte" };
            }
            return null;
        }

        private static Type DictionaryValueType(Type type)
        {
            Type dictionary = type.IsGenericType && type.GetGenericTypeDefinition() == typeof(IDictionary<,>)
                ? type
                : type.GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IDictionary<,>));
            return dictionary?.GetGenericArguments()[1];
        }

        private static Type ItemType(Type type)
        {
            if (type.IsArray)
            {
                return type.GetElementType();
            }
            Type enumerable = type.IsGenericType && type.GetGenericTypeDefinition() == typeof(IEnumerable<>)
                ? type
                : type.GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEnumerable<>));
            if (enumerable != null)
            {
                return enumerable.GetGenericArguments()[0];
            }
            return typeof(IEnumerable).IsAssignableFrom(type) ? typeof(object) : null;
        }

        private static string SchemaId(Type type)
        {
            if (!type.IsGenericType)
            {
                return type.Name;
            }
            string name = type.Name.Substring(0, type.Name.IndexOf('`'));
            return name + "[" + string.Join(",", type.GetGenericArguments().Select(SchemaId)) + "]";
        }

        internal static string CamelCase(string name)
        {
            return string.IsNullOrEmpty(name) ? name : char.ToLowerInvariant(name[0]) + name.Substring(1);
        }
    }
}
