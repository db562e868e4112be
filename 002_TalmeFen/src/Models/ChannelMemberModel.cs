/*
 * Binds a channel member entry; property names match the JSON keys as written, and ids default to
 * 0.
 */
using Newtonsoft.Json;

namespace TalmeFen.Models;

public class ChannelMemberModel
{
    public string socketId { get; set; } = null!;
    public int user_id { get; set; } = 0;
    public UserInfoModel user_info { get; set; } = null!;

    public class UserInfoModel
    {
        public int id { get; set; } = 0;
    }
}
