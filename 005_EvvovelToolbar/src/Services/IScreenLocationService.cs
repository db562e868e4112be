/*
 * Screen geometry queries: whether a point lies on a screen, a start point, and how much of a
 * rectangle's area is on screen.
 */
using EvvovelToolbar.Utility;
using System.Windows;

namespace EvvovelToolbar.Services
{
    public interface IScreenLocationService
    {
        bool IsPointOnScreen(double x, double y);
        Point GetStartPoint();
        double AreaOnScreen(Rect r);
    }
}
