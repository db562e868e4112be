/*
 * Supplies screen bounds from Windows Forms in physical pixels and the primary screen width from
 * WPF in device-independent units; ScreenLocationService divides the latter by the former to
 * convert between them.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using WinForms = System.Windows.Forms;
using System.Windows;

namespace EvvovelToolbar.Utility {
  public class ScreenUtility : IScreenUtility {
    public Rectangle GetPrimaryScreenForm() {
      return WinForms.Screen.PrimaryScreen.Bounds;
    }

    public IEnumerable<Rectangle> GetAllScreensForm() {
      return WinForms.Screen.AllScreens.Select(ctrl => ctrl.Bounds);
    }

    public double GetPrimaryScreenWidthParameter() {
      return SystemParameters.PrimaryScreenWidth;
    }
  }
}
