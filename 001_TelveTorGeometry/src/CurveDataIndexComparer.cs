using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
  /// <summary>
  /// Two CurveData count as duplicates when their Index values match, so Distinct or a HashSet
  /// keeps one per index.
  /// </summary>
  public class CurveDataIndexComparer : IEqualityComparer<CurveData>
  {
    public bool Equals(CurveData x, CurveData y)
    {
      return x.Index.Equals(y.Index);
    }

    //the hash code needs to be the same if the two objects are duplicates.
    //The other way isn't necessarily true, but doesn't matter.
    public int GetHashCode(CurveData obj)
    {
      return obj.Index.GetHashCode();
    }
  }
}
