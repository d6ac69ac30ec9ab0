namespace TelveTor.Geometry
{
  /// <summary>
  /// A curve's entry in an indexed list; CurveDataIndexComparer tells two entries apart by Index.
  /// </summary>
  public class CurveData
  {
    public int Index { get; set; }
  }
}
