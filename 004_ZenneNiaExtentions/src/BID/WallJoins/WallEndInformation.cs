/*
 * Holds what is known about one end of a wall in plain public fields that XmlSerializer can write:
 * the end's original point as three doubles, shortened and lengthened flags, a gap distance and
 * the walls joined at that end. Helpers look up those joined walls in a Revit document and read
 * their own persisted end data through WallJoinsPersistance to see whether the matching end was
 * shortened and with what gap. RestoreOriginal moves this wall's end back to the stored point.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.BID.WallJoins
{
    /// <summary>
    /// XmlInclude registers the list type and the element type with XmlSerializer; Obsolete marks
    /// the class as deprecated to callers.
    /// </summary>
    [Obsolete]
    [XmlInclude(typeof(List<WallEndInformation>)), XmlInclude(typeof(WallEndInformation))]
    public class WallEndInformation
    {
        /// <summary>
        /// The gap at this end; GetFirstConnectingShorthenedWallGap reads this field from the
        /// records of joined walls.
        /// </summary>
        public double GapDistance;
        public double OrgPointX;
        public double OrgPointY;
        public double OrgPointZ;

        public WallEndType EndType;

        /// <summary>
        /// Null until AddJoiningWall is first called or until deserialization fills it.
        /// </summary>
        public List<IdWallEndType> JoinsTo;

        public bool Shortened;
        public bool Lengthened;

        /// <summary>
        /// Defaults to 1.0 and is serialized along with the other public fields.
        /// </summary>
        public double Ver = 1.0;

        /// <summary>
        /// A public parameterless constructor, which XmlSerializer needs in order to create
        /// instances when reading.
        /// </summary>
        public WallEndInformation()
        {

        }

        public WallEndInformation(XYZ point, WallEndType endType, bool shortened, bool lengthened,
            double gapDistance = 0)
        {
            GapDistance = gapDistance;
            // A null point leaves all three coordinates at 0.
            if (point != null)
            {
                OrgPointX = point.X;
                OrgPointY = point.Y;
                OrgPointZ = point.Z;
            }

            EndType = endType;

            Shortened = shortened;
            Lengthened = lengthened;
        }

        /// <summary>
        /// Creates the list on first use, then appends; the same wall can be added more than once.
        /// </summary>
        public void AddJoiningWall(IdWallEndType joiningWall)
        {
            if (JoinsTo == null)
                JoinsTo = new List<IdWallEndType>() { joiningWall };
            else
                JoinsTo.Add(joiningWall);
        }

        /// <summary>
        /// Rebuilds an XYZ from the stored coordinates; if building it throws, the exception is
        /// swallowed and null is returned.
        /// </summary>
        public XYZ GetOrgPoint()
        {
            try
            {
                return new XYZ(OrgPointX, OrgPointY, OrgPointZ);
            }
            catch
            {
                //ignored
            }

            return null;
        }

        /// <summary>
        /// Resolves each stored integer id to a Wall in doc and leaves out ids for which
        /// WallUtilities.GetWall returns null.
        /// </summary>
        public List<Wall> GetJoiningWalls(Document doc)
        {
            var result = new List<Wall>();

            foreach (var joinsTo in this.JoinsTo)
            {
                var w = WallUtilities.GetWall(new ElementId(joinsTo.IdInt), doc);
                if (w != null)
                {
                    result.Add(w);
                }
            }

            return result;
        }

        /// <summary>
        /// Like GetJoiningWalls, but keeps only the entries whose EndType is WallEndType.Midlle.
        /// </summary>
        public List<Wall> GetMiddleJoiningWalls(Document doc)
        {
            var result = new List<Wall>();

            foreach (var joinsTo in this.JoinsTo)
            {
                if (joinsTo.EndType == WallEndType.Midlle)
                {
                    var w = WallUtilities.GetWall(new ElementId(joinsTo.IdInt), doc);
                    if (w != null)
                    {
                        result.Add(w);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Moves one end of a straight wall back to the stored original point and keeps the other
        /// end: Start builds the line from orgPoint to point 1, End from point 0 to orgPoint. Other
        /// end types, curved walls and walls not found change nothing. Assigning
        /// LocationCurve.Curve edits the model, so in Revit this must run inside an open
        /// transaction.
        /// </summary>
        public void RestoreOriginal(ElementId id, Autodesk.Revit.UI.UIApplication uiApp, WallEndType endType)
        {
            var thisWall = WallUtilities.GetWall(id, uiApp.ActiveUIDocument.Document);

            if (thisWall != null)
            {
                LocationCurve locCurve = TelveTor.Geometry.LocationUtils.GetLocationCurve(thisWall);

                if (locCurve.Curve is Line)
                {
                    XYZ orgPoint = GetOrgPoint();

                    if (endType == WallEndType.Start)
                    {
                        locCurve.Curve = TelveTor.Geometry.LineUtils.NewLineBound(orgPoint,
                            TelveTor.Geometry.CurveUtils.GetEndPoint(locCurve.Curve, 1));
                    }
                    else if (endType == WallEndType.End)
                    {
                        locCurve.Curve = TelveTor.Geometry.LineUtils.NewLineBound(
                            TelveTor.Geometry.CurveUtils.GetEndPoint(locCurve.Curve, 0), orgPoint);
                    }
                }
            }
        }

        /// <summary>
        /// True only when this end is shortened and at least one joined wall's matching end is
        /// shortened too.
        /// </summary>
        internal bool IsShorthenedAndConnectingShorthenedToo(Document doc)
        {
            return Shortened && IsConnectingWallsShorthened(doc);
        }

        /// <summary>
        /// Returns true at the first joined wall whose persisted record marks the joined end as
        /// shortened. Exceptions from that lookup, such as a missing end entry, are swallowed and
        /// the next wall is tried.
        /// </summary>
        internal bool IsConnectingWallsShorthened(Document doc)
        {
            foreach (var joinsTo in JoinsTo)
            {
                var w = joinsTo.GetWall(doc);
                if (w != null)
                {
                    WallEnds joinedWallEnds =
                        Common.Controls.Modify2MenuCommands.WallJoinsPersistance.GetWallJoinInformation(w);
                    if (joinedWallEnds != null)
                    {
                        try
                        {
                            if (joinedWallEnds.wallEnds[joinsTo.EndType].Shortened)
                                return true;
                        }
                        catch
                        {

                        }
                    }
                }
            }

            return false;
        }

        internal void SetOrgPoint(XYZ point)
        {
            OrgPointX = point.X;
            OrgPointY = point.Y;
            OrgPointZ = point.Z;
        }

        /// <summary>
        /// Follows the same walk as IsConnectingWallsShorthened and returns the GapDistance of the
        /// first shortened joined end, or 0 if none is found.
        /// </summary>
        internal double GetFirstConnectingShorthenedWallGap(Document doc)
        {
            foreach (var joinsTo in JoinsTo)
            {
                var w = joinsTo.GetWall(doc);
                if (w != null)
                {
                    WallEnds joinedWallEnds =
                        Common.Controls.Modify2MenuCommands.WallJoinsPersistance.GetWallJoinInformation(w);
                    if (joinedWallEnds != null)
                    {
                        try
                        {
                            if (joinedWallEnds.wallEnds[joinsTo.EndType].Shortened)
                                return joinedWallEnds.wallEnds[joinsTo.EndType].GapDistance;
                        }
                        catch
                        {

                        }
                    }
                }
            }

            return 0;
        }
    }
}
