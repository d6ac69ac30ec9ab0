/*
 * Holds a straight segment as two serializable points and rebuilds Revit lines from them,
 * optionally shifted. Length, equality and cloning all work from the stored points, so both must
 * have been set. Failures inside the line builders, the length or the comparison are caught and
 * reported as null, 0.0 or false.
 */
using Autodesk.Revit.DB;

using SerializedXYZ = TelveTor.Utilities.XYZPoint;

using TelveTor.Geometry;
using TelveTor.DebugUtilities;

namespace ZenneNia.Extentions.Common.StorageClasses
{
    public class SerializableCurve
    {
        #region Properties

        private SerializedXYZ startPoint;
        private SerializedXYZ endPoint;

        public SerializedXYZ StartPoint { get { return this.startPoint; } set { this.startPoint = value; } }

        public SerializedXYZ EndPoint { get { return this.endPoint; } set { this.endPoint = value; } }

        #endregion Properties

        #region Construction
        public SerializableCurve()
        {

        }

        /// <summary>
        /// End parameters 0 and 1 give the curve's start and end. A null curve or a failing read
        /// leaves both points null.
        /// </summary>
        public SerializableCurve(Curve curve)
        {
            if (curve != null)
            {
                try
                {
                    this.startPoint = new SerializedXYZ(curve.GetEndPoint(0));
                    this.endPoint = new SerializedXYZ(curve.GetEndPoint(1));
                }
                catch
                {
                    //Curve ir null vai arī neder.
                }
            }
        }

        public SerializableCurve(XYZ start, XYZ end)
        {
            try
            {
                this.startPoint = new SerializedXYZ(start);
                this.endPoint = new SerializedXYZ(end);
            }
            catch
            { }
        }
        #endregion Construction

        #region Methods


        /// <summary>
        /// Returns null when doc or either stored point is null, or when building the line throws.
        /// </summary>
        public Line GetLine(Document doc)
        {
            Line ln = null;
            try
            {
                if (doc != null && this.startPoint != null && this.EndPoint != null)
                {
                    ln = LineUtils.NewLineBound(startPoint.GetXYZ(), endPoint.GetXYZ());
                }
            }
            catch
            { }
            return ln;
        }

        /// <summary>
        /// Both points move by the same vector, so the line keeps its length and direction.
        /// Example: (0,0,0)-(10,0,0) with transl (0,5,0) gives (0,5,0)-(10,5,0).
        /// </summary>
        public Line GetLine(Document doc, XYZ transl)
        {
            Line ln = null;
            try
            {
                if (doc != null && this.startPoint != null && this.EndPoint != null)
                {
                    ln = LineUtils.NewLineBound(startPoint.GetXYZ() + transl, endPoint.GetXYZ() + transl);
                }
            }
            catch
            { }
            return ln;
        }

        /// <summary>
        /// The shift is direction scaled by offset, which equals the full offset only when
        /// direction has unit length. Example: a direction of (0,0,2) with offset 3 raises both
        /// ends by 6.
        /// </summary>
        public Line GetLinePushed(Document doc, XYZ direction, double offset)
        {
            Line ln = null;
            try
            {
                if (doc != null && this.startPoint != null && this.EndPoint != null)
                {
                    ln = LineUtils.NewLineBound(startPoint.GetXYZ() + direction * offset, endPoint.GetXYZ() + direction * offset);
                }
            }
            catch
            { }
            return ln;
        }

        public Line GetLinePushed(Document doc, XYZ transalationVec)
        {
            Line ln = null;
            try
            {
                if (doc != null && this.startPoint != null && this.EndPoint != null)
                {
                    ln = LineUtils.NewLineBound(startPoint.GetXYZ().Add(transalationVec), endPoint.GetXYZ().Add(transalationVec));
                }
            }
            catch
            { }
            return ln;
        }

        /// <summary>
        /// Example: points (0,0,0) and (3,4,0) give 5. A missing point makes the read throw, and
        /// 0.0 is returned.
        /// </summary>
        public double GetLength()
        {
            try
            {
                return StartPoint.GetXYZ().DistanceTo(EndPoint.GetXYZ());
            }
            catch
            { }
            return 0.0;
        }

        /// <summary>
        /// Nosaka, vai divi segmenti ir vienādi.
        /// </summary>
        internal bool IsEqual(SerializableCurve serializableCurve)
        {
            try
            {
                // Orientation is ignored: the segment matches when each of its ends is almost
                // equal to either end of the other, so a reversed copy counts as equal.
                if (this.StartPoint.GetXYZ().IsAlmostEqualTo(serializableCurve.StartPoint.GetXYZ()) || this.StartPoint.GetXYZ().IsAlmostEqualTo(serializableCurve.EndPoint.GetXYZ()))
                {
                    if (this.EndPoint.GetXYZ().IsAlmostEqualTo(serializableCurve.StartPoint.GetXYZ()) || this.EndPoint.GetXYZ().IsAlmostEqualTo(serializableCurve.EndPoint.GetXYZ()))
                    {
                        return true;
                    }
                }
            }
            catch { }
            return false;

        }
        public SerializableCurve Clone()
        {
            // Unlike the other methods, nothing catches exceptions here, so both points must be
            // set or the call throws.
            return new SerializableCurve(this.startPoint.GetXYZ(), this.endPoint.GetXYZ());
        }

        #endregion Methods

    }
}
