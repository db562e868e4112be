/*
 * Reads enums from JSON strings as StringEnumConverter does, but any read failure, such as a name
 * the enum lacks, yields null instead of an exception.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace EvvovelToolbar.Utility {
  public class SafeStringEnumConverter : StringEnumConverter {
    public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) {
      try {
        var result = base.ReadJson(reader, objectType, existingValue, serializer);
        return result;
      } catch {
        return null;
      }
    }
  }
}
