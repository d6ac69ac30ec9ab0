namespace TelveTor.Utilities
{
    /// <summary>
    /// Cross-section sizes of a cutting element or an opening: Dim1 holds the height or the
    /// (outer) diameter, Dim2 the width or the inner diameter.
    /// </summary>
    public partial class DimensionsInfo
    {
        public double Dim1;
        public double Dim2;
        public double Thickness;

        public DimensionsInfo()
        {
        }

        /// <summary>
        /// Missing values count as 0.
        /// </summary>
        public DimensionsInfo(double? dim1, double? dim2, double? thickness)
        {
            Dim1 = dim1 ?? 0;
            Dim2 = dim2 ?? 0;
            Thickness = thickness ?? 0;
        }
    }
}
