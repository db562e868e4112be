/*
 * Joins a per-wcms presence channel and elects which connected client handles task events. The
 * member list is replaced when the subscription completes and edited on join and leave events;
 * each change re-runs the election. A client handles tasks when no member has a higher
 * user_info.id than its own entry, found by socket id. ShouldPoll fires only when this client
 * becomes the handler, and task events are passed to the callback only while it is the handler.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TalmeFen.Models;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using SocketIOClient;

namespace TalmeFen.Api
{
    public class TouchClinicalTasksChannel : ITouchClinicalTasksChannel
    {

        private readonly BaseChannel channel;

        private bool shouldHandleTasks;

        public event EventHandler ShouldPoll;

        public TouchClinicalTasksChannel(
            IBaseSocketIO socketIO,
            Config.IAgent agent,
            IOptions<Config.AppSettings> appSettings
        )
        {
            // With WcmsId 42 the channel name is "touchTasks.wcms.42".
            channel = new BaseChannel(socketIO, appSettings, $"touchTasks.wcms.{agent.WcmsId}", "presence");

            // Captured by all three presence handlers, which share and change this one list.
            List<ChannelMemberModel> memberList = new List<ChannelMemberModel>();
            shouldHandleTasks = false;

            channel.On("presence:subscribed", (response) =>
            {
                memberList = response.GetValue<List<ChannelMemberModel>>(1);
                CheckShouldHandleTasks(memberList, socketIO.Id);
            });

            channel.On("presence:leaving", (response) =>
            {
                var leavingMember = response.GetValue<ChannelMemberModel>(1);
                // Matched by user_id; only the first match is removed.
                var contains = memberList.Find(m => m.user_id == leavingMember.user_id);
                if (contains != null)
                {
                    memberList.Remove(contains);
                    CheckShouldHandleTasks(memberList, socketIO.Id);
                }
            });

            channel.On("presence:joining", (response) =>
            {
                memberList.Add(response.GetValue<ChannelMemberModel>(1));
                CheckShouldHandleTasks(memberList, socketIO.Id);
            });
        }

        private void CheckShouldHandleTasks(List<ChannelMemberModel> members, string socketId)
        {
            var shouldHandle = false;

            var self = members.Find(m => m.socketId == socketId);

            // With member ids 3 and 7, the client with id 7 handles tasks and the one with id 3
            // does not; equal top ids both handle.
            shouldHandle = !members.Exists(m => m.user_info.id > self.user_info.id);


            // Firing only on the change from not handling to handling stops repeated presence
            // events from starting repeated polls.
            if (shouldHandle && !shouldHandleTasks)
            {
                ShouldPoll?.Invoke(this, EventArgs.Empty);
            }
            shouldHandleTasks = shouldHandle;
        }

        public void OnTaskEvent(Action<TouchClinicalTaskModel> callback)
        {
            // Events that arrive while this client is not the handler are dropped, not queued.
            channel.On("App\\Events\\TaskEvent", (response) =>
            {
                if (shouldHandleTasks)
                {
                    var model = response.GetValue<System.Text.Json.JsonElement>(1);
                    model = model.GetProperty("task");
                    // The "task" element is turned back into raw JSON text and parsed with
                    // Newtonsoft into the model.
                    var task = JsonConvert.DeserializeObject<TouchClinicalTaskModel>(model.ToString());
                    callback(task);
                }
            });
        }

        public async Task Subscribe()
        {
            await this.channel.Subscribe();
        }

        public async Task Unsubscribe()
        {
            await this.channel.Unsubscribe();
        }
    }
}
