using Newtonsoft.Json;

namespace TalmeFen
{
    /// <summary>
    /// The agent's reader for JSON payloads pushed by the service.
    /// </summary>
    public static class EvvovelJsonConvert
    {
        public static T? DeserializeObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }
}
