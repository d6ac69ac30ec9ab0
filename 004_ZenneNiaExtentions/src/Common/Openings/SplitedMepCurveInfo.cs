/*
 * Tracks one MEP curve that has been split into several elements, so a point on the original run
 * can be mapped to the piece that now covers it. The constructor records the curve's two end
 * points when it runs, and split pieces are appended afterwards. The static helpers keep a list of
 * these records and match a record to a curve only when both the integer id and the UniqueId
 * agree. A curve must be registered with UpdateAddSplitParts before AddSplitPart can attach pieces
 * to it.
 */
using System.Collections.Generic;

using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Openings.Serialization;

using TelveTor.Geometry;

namespace ZenneNia.Extentions.Common.Openings
{
    public class SplitedMepCurveInfo
    {
        public MEPCurve mainMepCurve;
        public PelreLiaCutPoint mainMepCurveStartP;
        public PelreLiaCutPoint mainMepCurveEndP;
        public List<MEPCurve> splitedParts = new List<MEPCurve>();

        /// <summary>
        /// The curve must have a LocationCurve; otherwise the cast yields null and reading Curve
        /// throws.
        /// </summary>
        public SplitedMepCurveInfo(MEPCurve mainCurve)
        {
            mainMepCurve = mainCurve;
            Curve locCurve = (mainCurve.Location as LocationCurve).Curve;
            mainMepCurveStartP = new PelreLiaCutPoint(locCurve.GetEndPoint(0));
            mainMepCurveEndP = new PelreLiaCutPoint(locCurve.GetEndPoint(1));
        }

        /// <summary>
        /// Leaves mainMepCurve null, so GetPipeByPointOnLocationLine throws on such an instance
        /// until the field is set.
        /// </summary>
        public SplitedMepCurveInfo()
        {

        }

        public void AddSplit(MEPCurve split)
        {
            splitedParts.Add(split);
        }

        /// <summary>
        /// The main curve is tested first, then the pieces in the order they were added. The first
        /// location curve whose IsOnCurve accepts the point wins, and null means no element covers
        /// it.
        /// </summary>
        public MEPCurve GetPipeByPointOnLocationLine(XYZ point)
        {
            Curve locCurve = (mainMepCurve.Location as LocationCurve).Curve;
            if (locCurve.IsOnCurve(point))
            {
                return mainMepCurve;
            }
            foreach (var splited in splitedParts)
            {
                Curve locCurveSplit = (splited.Location as LocationCurve).Curve;
                if (locCurveSplit.IsOnCurve(point))
                {
                    return splited;
                }
            }

            return null;
        }

        /// <summary>
        /// The list is passed by ref so a null list can be replaced with a new one that the caller
        /// sees. The incoming record's mainMepCurve must be set, because its Id is read for every
        /// non-null entry.
        /// </summary>
        public static void UpdateAddSplitParts(ref List<SplitedMepCurveInfo> splitedMepCurvesInfo, SplitedMepCurveInfo splitedMepCurveInfo)
        {
            if (splitedMepCurveInfo != null)
            {
                if (splitedMepCurvesInfo == null)
                {
                    splitedMepCurvesInfo = new List<SplitedMepCurveInfo>();
                }

                bool objectHasBeenFound = false;
                foreach (var splittedCurve in splitedMepCurvesInfo)
                {
                    if (splittedCurve != null && splittedCurve.mainMepCurve != null &&
                        splittedCurve.mainMepCurve.Id.IntegerValue == splitedMepCurveInfo.mainMepCurve.Id.IntegerValue &&
                        splittedCurve.mainMepCurve.UniqueId == splitedMepCurveInfo.mainMepCurve.UniqueId)
                    {
                        // The existing record takes the incoming record's list object itself, so
                        // later additions through either record land in the same list.
                        splittedCurve.splitedParts = splitedMepCurveInfo.splitedParts;
                        objectHasBeenFound = true;
                        break;
                    }
                }
                if (!objectHasBeenFound)
                {
                    splitedMepCurvesInfo.Add(splitedMepCurveInfo);
                }
            }
        }

        public static void AddSplitPart(ref List<SplitedMepCurveInfo> splitedMepCurvesInfo, MEPCurve mainCurve, MEPCurve splitPart)
        {
            // When no record matches mainCurve, the piece is not stored; this includes the case
            // where the list was null and has just been created empty.
            if (mainCurve != null && splitPart != null)
            {
                if (splitedMepCurvesInfo == null)
                {
                    splitedMepCurvesInfo = new List<SplitedMepCurveInfo>();
                }

                foreach (var splittedCurve in splitedMepCurvesInfo)
                {
                    if (splittedCurve != null && splittedCurve.mainMepCurve != null &&
                        splittedCurve.mainMepCurve.Id.IntegerValue == mainCurve.Id.IntegerValue &&
                        splittedCurve.mainMepCurve.UniqueId == mainCurve.UniqueId)
                    {
                        splittedCurve.AddSplit(splitPart);
                        break;
                    }
                }
            }
        }

        public static SplitedMepCurveInfo GetSplitedMepCurveInfo(List<SplitedMepCurveInfo> splitedMepCurvesInfo, MEPCurve mainCurve)
        {
            SplitedMepCurveInfo splitedMepCurveInfo = null;
            try
            {
                if (mainCurve != null && splitedMepCurvesInfo != null && splitedMepCurvesInfo.Count > 0)
                {
                    foreach (var splitedCurve in splitedMepCurvesInfo)
                    {
                        if (splitedCurve != null && splitedCurve.mainMepCurve != null &&
                            splitedCurve.mainMepCurve.Id.IntegerValue == mainCurve.Id.IntegerValue &&
                            splitedCurve.mainMepCurve.UniqueId == mainCurve.UniqueId)
                        {
                            splitedMepCurveInfo = splitedCurve;
                            break;
                        }
                    }
                }
            }
            catch { }

            // A miss returns a fresh record built from mainCurve that is not added to the list;
            // the result is null only when mainCurve is null.
            if (splitedMepCurveInfo == null && mainCurve != null)
            {
                splitedMepCurveInfo = new SplitedMepCurveInfo(mainCurve);
            }

            return splitedMepCurveInfo;
        }
    }
}
