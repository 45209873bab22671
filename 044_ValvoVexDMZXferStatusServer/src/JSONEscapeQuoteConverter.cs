using System;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.XferStatusServer
{
    /// <summary>
    /// Writes JSON strings so that the JSON text can stand inside a single-quoted MySQL string
    /// literal and read back unchanged: single quotes are doubled, and backslashes and double
    /// quotes get the extra backslash the literal takes away. Reading is left to the default.
    /// </summary>
    public class JSONEscapeQuoteConverter : JsonConverter
    {
        public override bool CanRead => false;

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(string);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteValue(((string)value).Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("'", "''"));
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            throw new NotSupportedException("JSONEscapeQuoteConverter only writes");
        }
    }
}
