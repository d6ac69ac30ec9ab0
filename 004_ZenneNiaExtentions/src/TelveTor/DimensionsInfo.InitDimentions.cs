using ZenneNia.Extentions.Common.StorageClasses;

namespace TelveTor.Utilities
{
    public partial class DimensionsInfo
    {
        /// <summary>
        /// The sizes of an element read from an IFC model: a rectangular section keeps its width in
        /// Dimention0 and its height in Dimention1, any other its diameter in Dimention0.
        /// </summary>
        public static DimensionsInfo InitDimentions(InsertElementData data)
        {
            if (data == null)
                return new DimensionsInfo();
            if (data.Shape == Shape.Rectangular)
                return new DimensionsInfo(data.Dimention1, data.Dimention0, 0);
            return new DimensionsInfo(data.Dimention0, 0, 0);
        }
    }
}
