/*
 * Binds an update entry's version string and download URL from the version and downloadUrl keys.
 */
using Newtonsoft.Json;
using System;

namespace TalmeFen.Models;

public class UpdateData
{
    [JsonProperty("version")]
    public string Version { get; set; } = null!;

    [JsonProperty("downloadUrl")]
    public string DownloadUrl { get; set; } = null!;
}
