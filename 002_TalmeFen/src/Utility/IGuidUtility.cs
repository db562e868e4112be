using System;

namespace TalmeFen.Utility
{
    /// <summary>
    /// An abstraction representing the generation of Guids.
    /// </summary>
    public interface IGuidUtility
    {
        /// <summary>
        /// Creates a new Guid.
        /// </summary>
        Guid NewGuid();
    }
}
