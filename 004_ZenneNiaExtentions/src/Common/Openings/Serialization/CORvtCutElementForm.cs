namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// Identification types of cut element forms for calculation.
    /// Undefined state is not supported, and thus in the case setting solid state are to be used
    /// instead.
    /// </summary>
    public enum CORvtCutElementForm
    {
        /// <summary>
        /// Undefined is the zero value but is not supported for calculation.
        /// </summary>
        Undefined = 0,
        Rectangle = 1,
        Cylinder = 2
    }
}
