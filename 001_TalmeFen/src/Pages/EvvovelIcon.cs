/*
 * Icon choices for the Evvovel display: Regular or Warning.
 */
namespace TalmeFen.Pages
{
    public enum EvvovelIcon
    {
        Regular,
        Warning
    }
}
