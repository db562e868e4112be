/*
 * Answers window placement questions in WPF device-independent units. Each screen's pixel bounds
 * from IScreenUtility are scaled by one factor taken from the primary screen. From these it tells
 * whether a point lies on a screen, how much of a rectangle is visible and where a window starts
 * by default.
 */
using EvvovelToolbar.Utility;
using System.Windows;

namespace EvvovelToolbar.Services {
  public class ScreenLocationService(IScreenUtility _screenUtility) : IScreenLocationService {
    private readonly IScreenUtility screenUtility = _screenUtility;

    public bool IsPointOnScreen(double x, double y) {
      bool inBounds = false;

      // this gets the DPI aware screen bounds
      double scaleFactor = screenUtility.GetPrimaryScreenWidthParameter() / screenUtility.GetPrimaryScreenForm().Width;
      foreach (var screenBounds in screenUtility.GetAllScreensForm()) {
        var left = screenBounds.X * scaleFactor;
        var right = (screenBounds.Width + screenBounds.X) * scaleFactor;
        var top = screenBounds.Y * scaleFactor;
        var bottom = (screenBounds.Height + screenBounds.Y) * scaleFactor;

        // The comparisons are strict, so a point exactly on a screen edge counts as off that
        // screen.
        if (x > left && x < right && y > top && y < bottom) {
          inBounds = true;
        }
      }
      return inBounds;
    }

    public double AreaOnScreen(Rect r) {
      double area = 0.0;
      // this gets the DPI aware screen bounds
      double scaleFactor = screenUtility.GetPrimaryScreenWidthParameter() / screenUtility.GetPrimaryScreenForm().Width;
      foreach (var screenBounds in screenUtility.GetAllScreensForm()) {
        var left = screenBounds.X * scaleFactor;
        // Here right and bottom hold the scaled width and height, which the Rect constructor takes
        // after left and top; the visible area is summed over all screens.
        var right = screenBounds.Width * scaleFactor;
        var top = screenBounds.Y * scaleFactor;
        var bottom = screenBounds.Height * scaleFactor;

        System.Windows.Rect rect1 = new System.Windows.Rect(left, top, right, bottom);
        System.Windows.Rect rect2 = System.Windows.Rect.Intersect(rect1, r);
        if (!rect2.IsEmpty) {
          area += rect2.Height * rect2.Width;
        }
      }
      return area;
    }

    public Point GetStartPoint() {
      var screenBounds = screenUtility.GetPrimaryScreenForm();
      var scaleFactor = screenUtility.GetPrimaryScreenWidthParameter() / screenBounds.Width;

      // The start point is twenty percent in from the primary screen's top-left corner, so a 1920
      // x 1080 primary at the origin with factor 0.667 gives about (256, 144).
      var x = ((screenBounds.Width * 0.2) + screenBounds.X) * scaleFactor;
      var y = ((screenBounds.Height * 0.2) + screenBounds.Y) * scaleFactor;
      return new Point(x, y);
    }
  }
}
