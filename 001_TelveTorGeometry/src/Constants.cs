/*
 * Holds shared constants: finite double bounds of minus and plus 1e18, and two parameter-name
 * strings.
 */
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
  public class Constants
  {
    public const double DOUBLE_MIN_VALUE = -1e18;
    public const double DOUBLE_MAX_VALUE = 1e18;
    public const string ParameterName_Rotate = "Rotate";
    public const string ParameterName_Slope = "Slope";
  }
}
