/*
 * Limits JSON serialization to a given set of property names, compared case-insensitively.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// A custom Json resolver that allows to serialize only the required fields.
    /// </summary>
    public class JsonSerializePropertiesResolver : DefaultContractResolver
    {
        private readonly HashSet<string> propertyNamesToSerialize;

        public JsonSerializePropertiesResolver(params string[] propertyNamesToSerialize)
        {
            this.propertyNamesToSerialize = new HashSet<string>(propertyNamesToSerialize, StringComparer.InvariantCultureIgnoreCase);
        }

        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            JsonProperty property = base.CreateProperty(member, memberSerialization);
            // PropertyName is the resolved JSON name, so a renamed property must be listed under
            // its JSON name. Unlisted properties remain in the contract but are never written.
            if (!this.propertyNamesToSerialize.Contains(property.PropertyName))
            {
                property.ShouldSerialize = _ => false;
            }
            return property;
        }
    }
}
