// Stand-in for the fastJSON library (namespace fastJSON: JSON, JSONParameters), which no package registry serves.
// Only the members that 010_zallevel calls, done over Newtonsoft.Json.
using System;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace fastJSON
{
    public sealed class JSONParameters
    {
        // The callers turn this on to see get-only properties, and turn UseExtensions off to drop type metadata.
        public bool ShowReadOnlyProperties = false;
        public bool UseExtensions = true;
    }

    public static class JSON
    {
        public static object ToObject(string json, Type type)
        {
            return JsonConvert.DeserializeObject(json, type);
        }

        public static T ToObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }

        public static string ToJSON(object obj, JSONParameters param)
        {
            var settings = new JsonSerializerSettings
            {
                ContractResolver = new Resolver(param.ShowReadOnlyProperties),
                TypeNameHandling = param.UseExtensions ? TypeNameHandling.Objects : TypeNameHandling.None
            };
            return JsonConvert.SerializeObject(obj, settings);
        }

        private sealed class Resolver : DefaultContractResolver
        {
            private readonly bool showReadOnly;

            public Resolver(bool showReadOnly)
            {
                this.showReadOnly = showReadOnly;
            }

            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                var property = base.CreateProperty(member, memberSerialization);
                if (!showReadOnly && member is PropertyInfo info && !info.CanWrite)
                    property.ShouldSerialize = _ => false;
                return property;
            }
        }
    }
}
