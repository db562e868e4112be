namespace TalmeFen.Utility
{
    /// <summary>
    /// Arguments of a pipe client's connect or disconnect.
    /// </summary>
    public interface IConnectionEventArgs<T>
    {
        IPipeConnectionUtility<T> Connection { get; }
    }
}
