namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// The sizes of an opening (feet): Dim1 the height or diameter, Dim2 the width.
    /// </summary>
    public class PelreLiaOpeningDimentions
    {
        public double Dim1;
        public double Dim2;
    }
}
