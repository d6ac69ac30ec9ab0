using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    /// <summary>
    /// The axes of an MEP curve's cross-section: the width and the height direction, as the
    /// curve's end connector gives them (its coordinate system's X and Y).
    /// </summary>
    public class MepCurveWHVectors
    {
        public XYZ WidthVector;
        public XYZ HeigthVector;

        public MepCurveWHVectors(XYZ widthVector, XYZ heigthVector)
        {
            WidthVector = widthVector;
            HeigthVector = heigthVector;
        }

        /// <summary>
        /// Turns the plan-based offset and face-search directions of a placement on the curve into
        /// the section's axes: offsetVector becomes the width direction on the side it pointed to,
        /// searchVector the height direction, pointing up.
        /// </summary>
        public void CorrectHeightAndOffsetVectors(ref XYZ offsetVector, ref XYZ searchVector)
        {
            if (WidthVector == null || HeigthVector == null)
                return;
            offsetVector = offsetVector != null && offsetVector.DotProduct(WidthVector) < 0 ? WidthVector.Negate() : WidthVector;
            searchVector = HeigthVector.Z < 0 ? HeigthVector.Negate() : HeigthVector;
        }
    }

    public static class MepCurveWidthHeightVectors
    {
        /// <summary>The section axes at the curve's first connector; null when it has none.</summary>
        public static MepCurveWHVectors GetMepCurveWHVectors(MEPCurve mepCurve)
        {
            if (mepCurve == null)
                return null;
            foreach (Connector connector in mepCurve.ConnectorManager.Connectors)
            {
                Transform system = connector.CoordinateSystem;
                return new MepCurveWHVectors(system.BasisX, system.BasisY);
            }
            return null;
        }

        /// <summary>
        /// As GetMepCurveWHVectors, each axis turned so that its largest coordinate is positive, so
        /// that both ends of the curve give the same axes.
        /// </summary>
        public static MepCurveWHVectors GetMepCurveWHVectorsByPositiveDirection(Element element)
        {
            MepCurveWHVectors vectors = GetMepCurveWHVectors(element as MEPCurve);
            if (vectors != null)
            {
                vectors.WidthVector = Positive(vectors.WidthVector);
                vectors.HeigthVector = Positive(vectors.HeigthVector);
            }
            return vectors;
        }

        private static XYZ Positive(XYZ vector)
        {
            double largest = vector.X;
            if (System.Math.Abs(vector.Y) > System.Math.Abs(largest)) largest = vector.Y;
            if (System.Math.Abs(vector.Z) > System.Math.Abs(largest)) largest = vector.Z;
            return largest < 0 ? vector.Negate() : vector;
        }
    }
}
