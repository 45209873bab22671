using System;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ValvoVex.DMZ.Application.Contracts.Common
{
    /// <summary>
    /// For enums that carry several names per value (names other parts use, joined to the
    /// declared members): a serializer that writes enum names writes the first declared name of
    /// the value, so the JSON keeps the names clients know. Without a StringEnumConverter the
    /// value is written as a number, as the serializer would by default. Any of the names, or the
    /// number, is read back.
    /// </summary>
    public class JoinedNamesEnumConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return (Nullable.GetUnderlyingType(objectType) ?? objectType).IsEnum;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            if (!serializer.Converters.OfType<StringEnumConverter>().Any())
            {
                writer.WriteValue(Convert.ToInt64(value));
                return;
            }

            var field = value.GetType()
                .GetFields(BindingFlags.Public | BindingFlags.Static)
                .FirstOrDefault(f => Equals(f.GetValue(null), value));
            if (field != null)
            {
                writer.WriteValue(field.Name);
            }
            else
            {
                writer.WriteValue(Convert.ToInt64(value));
            }
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var enumType = Nullable.GetUnderlyingType(objectType) ?? objectType;
            switch (reader.TokenType)
            {
                case JsonToken.Null:
                    return null;
                case JsonToken.Integer:
                    return Enum.ToObject(enumType, reader.Value);
                case JsonToken.String:
                    return Enum.Parse(enumType, (string)reader.Value, true);
                default:
                    throw new JsonSerializationException($"Unexpected token {reader.TokenType} for enum {enumType.Name}.");
            }
        }
    }
}
