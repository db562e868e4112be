/*
 * Task channel contract: subscribe or unsubscribe, raise ShouldPoll, and hand task events to a
 * registered callback.
 */
using System;
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public interface ITouchClinicalTasksChannel
    {
        event EventHandler ShouldPoll;
        Task Subscribe();
        Task Unsubscribe();
        void OnTaskEvent(Action<TouchClinicalTaskModel> callback);
    }
}
