/*
 * Screen bounds as System.Drawing rectangles for the primary screen and for all screens, plus a
 * primary screen width value.
 */
using System.Collections.Generic;
using System.Drawing;

namespace EvvovelToolbar.Utility
{
    public interface IScreenUtility
    {
        Rectangle GetPrimaryScreenForm();
        IEnumerable<Rectangle> GetAllScreensForm();
        public double GetPrimaryScreenWidthParameter();
    }
}
