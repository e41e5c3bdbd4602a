/*
 * Adapts Json.NET to scripts in two independent ways: a contract resolver drops every Guid and
 * nullable Guid member when objects are serialized, and a read-only converter turns any JSON value
 * into nested string-keyed dictionaries, lists and plain .NET values. Each is used by adding it to
 * a serializer's settings, as ContractResolver or among Converters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace LuaEngine
{
    /// <summary>
    /// Leaves Guid members out when objects are flattened for scripts.
    /// </summary>
    public class IgnoreGuidsResolver : DefaultContractResolver
    {
        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            JsonProperty property = base.CreateProperty(member, memberSerialization);
            // Guid? is a different type from Guid, so both checks are needed; the member stays in
            // the contract, and ShouldSerialize returning false makes the serializer skip it on
            // write only.
            if (property.PropertyType == typeof(Guid) || property.PropertyType == typeof(Guid?))
            {
                property.ShouldSerialize = _ => false;
            }
            return property;
        }
    }

    /// <summary>
    /// Reads JSON into Dictionary&lt;string, object&gt; all the way down: objects become
    /// dictionaries, arrays lists and values plain .NET values, so Lua can index them.
    /// </summary>
    public class NestedDictionaryConverter : JsonConverter
    {
        /// <summary>
        /// With CanWrite false, Json.NET never calls WriteJson and writes these dictionaries the
        /// default way, so the throwing WriteJson is not reached through a serializer.
        /// </summary>
        public override bool CanWrite => false;

        public override bool CanConvert(Type objectType)
        {
            // Only these two exact types are taken; other dictionary types fall back to normal
            // deserialization.
            return objectType == typeof(IDictionary<string, object>) || objectType == typeof(Dictionary<string, object>);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // The whole current value is loaded at once and converted by ToPlain, so nested
            // objects never go back through the serializer.
            return ToPlain(JToken.Load(reader));
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }

        private static object ToPlain(JToken token)
        {
            switch (token.Type)
            {
                case JTokenType.Object:
                    // Example: {"a":{"b":[1,null]}} becomes a dictionary whose "a" is a dictionary
                    // whose "b" is a list holding 1 and null.
                    return ((JObject)token).Properties().ToDictionary(p => p.Name, p => ToPlain(p.Value));
                case JTokenType.Array:
                    return token.Select(ToPlain).ToList();
                case JTokenType.Null:
                case JTokenType.Undefined:
                    return null;
                default:
                    // Every remaining token type is a JValue, whose Value is the underlying
                    // string, number, boolean or date.
                    return ((JValue)token).Value;
            }
        }
    }
}
