/*
 * With no JsonProperty attributes, Newtonsoft binds keys like socketId, user_id and user_info
 * directly by these property names.
 */
using TalmeFen.Config;
using Newtonsoft.Json;

namespace TalmeFen.Models
{
    public class ChannelMemberModel
    {
        public string socketId { get; set; }

        public int user_id { get; set; }

        public UserInfoModel user_info { get; set; }

        public class UserInfoModel
        {
            public int id { get; set; }
        }
    }
}
