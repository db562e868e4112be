/*
 * Carries one required Url, which an object initializer must set.
 */
namespace TalmeFen.Core.Models;

public class OpenBrowserMessage
{
    public OpenBrowserMessage()
    {
    }

    public required string Url { get; set; }
}
