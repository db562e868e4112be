/*
 * Lists three modes for which windows open: desktop only, toolbar only, or both.
 */
namespace EvvovelToolbar.Enums
{
    public enum OpenModes
    {
        DesktopOnly = 0,
        ToolbarOnly = 1,
        DesktopAndToolbar = 2,
    }
}
