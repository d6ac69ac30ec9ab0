namespace TelveTor.Geometry
{
    /// <summary>
    /// Lengths (feet) and sines of angles below this count as zero.
    /// </summary>
    internal static class GeometryTolerance
    {
        internal const double Value = 1e-6;
    }
}
