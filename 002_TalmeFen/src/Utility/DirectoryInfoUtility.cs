namespace TalmeFen.Utility
{
    /// <summary>
    /// A directory FileUtility.CreateDirectory made; callers use none of its details.
    /// </summary>
    public class DirectoryInfoUtility : IDirectoryInfoUtility
    {
    }
}
