using System.IO.Abstractions;

namespace TalmeFen
{
    /// <summary>
    /// Calls the agent makes that .NET Framework 4.8 (and System.IO.Abstractions' build for it)
    /// lacks, with the same results.
    /// </summary>
    internal static class Net48Extensions
    {
        public static Task<string> ReadAllTextAsync(this IFile file, string path)
        {
            return Task.Run(() => file.ReadAllText(path));
        }

        public static bool TryDequeue<T>(this Queue<T> queue, out T result)
        {
            if (queue.Count == 0)
            {
                result = default!;
                return false;
            }
            result = queue.Dequeue();
            return true;
        }
    }
}
