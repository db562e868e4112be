/*
 * Builds a subscription payload: the channel name plus an auth object whose headers carry the
 * token as a Bearer Authorization value.
 */
using Newtonsoft.Json;

namespace TalmeFen.Models;

public class SubscribeModel
{
    private readonly string bearerToken;

    public SubscribeModel(string _channel, string _bearerToken)
    {
        channel = _channel;
        bearerToken = _bearerToken;
    }

    public string channel { get; }
    public object auth => new
    {
        headers = new
        {
            Authorization = $"Bearer {bearerToken}"
        }
    };
}
