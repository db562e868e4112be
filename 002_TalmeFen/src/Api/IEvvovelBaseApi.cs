/*
 * REST client contract: set Endpoint, then GET with optional query parameters, PUT by id, or POST.
 */
namespace TalmeFen.Api;

public interface IEvvovelBaseApi
{
	string Endpoint { get; set; }

	Task<HttpResponseMessage> Get(Dictionary<string, string>? urlParams);
	Task<HttpResponseMessage> Put(string id, object values);
	Task<HttpResponseMessage> Post(object values);
}
