// Stand-in for fastJSON (not served by any registry): object <-> JSON text, handed on to Newtonsoft.Json.
using System;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace fastJSON
{
    public class JSON
    {
        public static readonly JSON Instance = new JSON();

        public string ToJSON(object obj, JSONParamters param)
        {
            ISerializable notified = obj as ISerializable;
            if (notified != null) notified.OnBeforeSerialize();
            try
            {
                JsonSerializerSettings settings = new JsonSerializerSettings
                {
                    NullValueHandling = param.SerializeNullValues ? NullValueHandling.Include : NullValueHandling.Ignore,
                    DateTimeZoneHandling = param.UseUTCDateTime ? DateTimeZoneHandling.Utc : DateTimeZoneHandling.Local,
                    ContractResolver = new WritableOnlyResolver(param.ShowReadOnlyProperties),
                };
                return JsonConvert.SerializeObject(obj, settings);
            }
            finally
            {
                if (notified != null) notified.OnAfterSerialize();
            }
        }

        public T ToObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>Leaves out properties that can't be set, unless they are asked for.</summary>
        class WritableOnlyResolver : DefaultContractResolver
        {
            readonly bool showReadOnly;
            public WritableOnlyResolver(bool showReadOnly) { this.showReadOnly = showReadOnly; }

            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                JsonProperty property = base.CreateProperty(member, memberSerialization);
                if (!showReadOnly && !property.Writable) property.ShouldSerialize = o => false;
                return property;
            }
        }
    }
}
