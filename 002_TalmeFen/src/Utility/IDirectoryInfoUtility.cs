namespace TalmeFen.Utility
{
    /// <summary>
    /// A directory that IFileUtility.CreateDirectory made.
    /// </summary>
    public interface IDirectoryInfoUtility
    {
    }
}
