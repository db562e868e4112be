using System.Threading.Tasks;

namespace TalmeFen.Api
{
    /// <summary>
    /// PutFetched marks a task as fetched by id; Put returns the task's response; CallIn calls a
    /// patient in.
    /// </summary>
    public interface ITouchClinicalTasksApi
    {
        Task<TouchClinicalTaskModel[]> Get();
        Task<bool> Put(TouchClinicalTaskResponseModel response, string id);
        Task<bool> PutFetched(string id);
        Task CallIn(string patient, string destination, string siteId, string nhsNumber = null);
    }
}
