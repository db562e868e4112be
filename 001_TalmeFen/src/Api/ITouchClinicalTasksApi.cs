using System.Threading.Tasks;

namespace TalmeFen.Api
{
    /// <summary>
    /// PutFetched marks a task as fetched by id; Put returns the task's response.
    /// </summary>
    public interface ITouchClinicalTasksApi
    {
        Task<TouchClinicalTaskModel[]> Get();
        Task<bool> Put(object response, string id);
        Task<bool> PutFetched(string id);
    }
}
