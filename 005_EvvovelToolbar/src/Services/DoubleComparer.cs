/*
 * Orders doubles but treats values within precision of each other as equal; with precision 0.01,
 * Compare(1.0, 1.005) is 0 and Compare(1.0, 1.02) is -1.
 */
using System;
using System.Collections.Generic;

namespace EvvovelToolbar.Services {
  public class DoubleComparer(double _precision = 0d) : IComparer<double> {
    private readonly double precision = _precision;

    public int Compare(double x, double y) {
      if (Math.Abs(x - y) <= precision) return 0;
      return x.CompareTo(y);
    }
  }

}
