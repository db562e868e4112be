/*
 * Contract for a REST resource at a settable Endpoint: GET with URL parameters, PUT of values by
 * id, and POST.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public interface IEvvovelBaseApi
    {
        string Endpoint { get; set; }
        Task<HttpResponseMessage> Get(Dictionary<string, string> urlParams);
        Task<HttpResponseMessage> Put(string id, object values);
        Task<HttpResponseMessage> Post(object values);
    }
}
