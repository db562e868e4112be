/*
 * Creates a browser form for a URL, optionally flagged as the first one.
 */
using zallevel;

namespace EvvovelToolbar.Utility
{
    public interface IBrowserFormFactory
    {
        IBrowserForm GetInstance(string url, bool isFirst = false);
    }
}
