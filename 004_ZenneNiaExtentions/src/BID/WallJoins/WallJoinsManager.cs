using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.Geometry;
using ZenneNia.Extentions.BID.WallJoins.Configuration;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;

namespace ZenneNia.Extentions.BID.WallJoins
{
    /// <summary>
    /// Disjoins wall ends with a gap and undoes it. A disjoined end stops joining; shortened, it ends
    /// the gap short of the near face of the wall it joined; lengthened, it reaches that wall's far face.
    /// The end's original point and the walls it joined are stored on the wall (WallEnds); a wall whose
    /// side a disjoined end met keeps that end in its middle entry.
    /// </summary>
    public class WallJoinsManager
    {
        private readonly UIApplication _uiApp;

        public WallJoinsManager(UIApplication uiApp)
        {
            _uiApp = uiApp;
        }

        /// <summary>
        /// Shortens the ends the configuration names (start, end or both) of the walls by its gap, in one
        /// transaction; ends disjoined already are left as they are. The joins of all the ends are read
        /// before any end changes, so walls that join each other both get their gap. Returns the number
        /// of ends disjoined.
        /// </summary>
        public int DisallowWallJoins(IList<Wall> walls, WallJoinsConfiguration configuration)
        {
            List<WallEndType> ends = new List<WallEndType>();
            if (configuration.ShorteringType != WallShorteningType.AtEndPoint)
                ends.Add(WallEndType.Start);
            if (configuration.ShorteringType != WallShorteningType.AtStartPoint)
                ends.Add(WallEndType.End);

            var found = new List<Tuple<Wall, WallEndType, List<WallsToConnectJoin>>>();
            foreach (Wall wall in walls)
            {
                foreach (WallEndType end in ends)
                {
                    List<WallsToConnectJoin> joins = new List<WallsToConnectJoin>();
                    WallConnections.InvestigateWallsConnectionsOneEnd(ref joins, wall, end);
                    found.Add(Tuple.Create(wall, end, joins));
                }
            }

            int count = 0;
            using (Transaction transaction = new Transaction(_uiApp.ActiveUIDocument.Document, "Disjoin wall ends"))
            {
                transaction.Start();
                foreach (var end in found)
                {
                    if (Disallow(end.Item1, configuration.GapDistanceInFeet, WallShorteningType.ShorthenOneEnd, end.Item2, end.Item3, false))
                        count++;
                }
                transaction.Commit();
            }
            return count;
        }

        /// <summary>
        /// Disjoins one end: ShorthenOneEnd or LenthenOneEnd with the gap. An end disjoined already is
        /// recorded anew only with overwrite. startTransaction false works in the caller's transaction.
        /// Returns false when nothing joins the end.
        /// </summary>
        public bool DisallowWallJoinsToOneEnd(Wall wall, double gapDistanceInFeet, WallShorteningType shorteningType, WallEndType endType, bool startTransaction, bool overwrite)
        {
            List<WallsToConnectJoin> joins = new List<WallsToConnectJoin>();
            WallConnections.InvestigateWallsConnectionsOneEnd(ref joins, wall, endType);
            if (!startTransaction)
                return Disallow(wall, gapDistanceInFeet, shorteningType, endType, joins, overwrite);
            using (Transaction transaction = new Transaction(wall.Document, "Disjoin wall end"))
            {
                transaction.Start();
                bool done = Disallow(wall, gapDistanceInFeet, shorteningType, endType, joins, overwrite);
                transaction.Commit();
                return done;
            }
        }

        private bool Disallow(Wall wall, double gap, WallShorteningType shorteningType, WallEndType endType, List<WallsToConnectJoin> joins, bool overwrite)
        {
            WallEnds stored = WallJoinsPersistance.GetWallJoinInformation(wall) ?? new WallEnds(wall);
            if (joins.Count == 0 || (!overwrite && stored.wallEnds != null && stored.wallEnds.ContainsKey(endType)))
                return false;

            Document document = wall.Document;
            XYZ original = WallUtilities.GetWallEndPoint(wall, (int)endType);
            bool shorten = shorteningType != WallShorteningType.LenthenOneEnd;
            WallEndInformation information = new WallEndInformation(original, endType, shorten, !shorten, gap);
            foreach (WallsToConnectJoin join in joins)
                information.AddJoiningWall(join.GetOther(wall));

            // Along the wall's line, outward at this end: where the first joined wall's faces are.
            Line line = (Line)LocationUtils.GetLocationCurveCurve(wall);
            XYZ outward = endType == WallEndType.Start ? line.Direction.Negate() : line.Direction;
            Wall joined = WallUtilities.GetWall(new ElementId(information.JoinsTo[0].IdInt), document);
            Plane exterior, interior;
            WallUtilities.GetWallSideFacesPlanes(joined, out exterior, out interior);
            double[] faces = new[] { exterior, interior }
                .Select(plane => IntersectionUtils.LinePlaneIntersection(plane.Normal, plane.Origin, original, original + outward))
                .Where(point => point != null)
                .Select(point => (point - original).DotProduct(outward)).ToArray();
            if (faces.Length == 0)
                return false;
            double move = shorten ? faces.Min() - gap : faces.Max();

            WallUtilities.DisallowWallJoinAtEnd(wall, endType);
            XYZ moved = move < 0 ? WallUtilities.MakeWallShorter(wall, (int)endType, -move, document) : WallUtilities.MakeWallLonger(wall, (int)endType, move, document);
            if (moved == null)
                return false;

            stored.AddWallEndInformation(information);
            stored.SetLocationCurve(LocationUtils.GetLocationCurveCurve(wall));
            WallJoinsPersistance.SetWallJoinInformation(wall, stored);

            foreach (IdWallEndType item in information.JoinsTo.Where(j => j.EndType == WallEndType.Midlle))
            {
                Wall side = item.GetWall(document);
                WallEnds sideEnds = WallJoinsPersistance.GetWallJoinInformation(side) ?? new WallEnds(side);
                WallEndInformation middle = sideEnds.wallEnds != null && sideEnds.wallEnds.ContainsKey(WallEndType.Midlle)
                    ? sideEnds.wallEnds[WallEndType.Midlle] : new WallEndInformation(null, WallEndType.Midlle, false, false);
                if (middle.JoinsTo == null || !middle.JoinsTo.Any(j => j.IdInt == wall.Id.IntegerValue && j.EndType == endType))
                    middle.AddJoiningWall(new IdWallEndType(wall.Id, endType));
                sideEnds.AddWallEndInformation(middle);
                WallJoinsPersistance.SetWallJoinInformation(side, sideEnds);
            }
            return true;
        }

        /// <summary>Flips the walls' disjoined ends between shortened and lengthened.</summary>
        public void ReverseWallEnds(IList<Wall> walls)
        {
            foreach (Wall wall in walls)
            {
                WallEnds stored = WallJoinsPersistance.GetWallJoinInformation(wall);
                foreach (WallEndType end in StoredEnds(stored))
                    stored.Reverse(end, _uiApp);
            }
        }

        /// <summary>Puts the walls' disjoined ends back where they were, joined again, and forgets them.</summary>
        public void RestoreWallEnds(IList<Wall> walls)
        {
            foreach (Wall wall in walls)
            {
                WallEnds stored = WallJoinsPersistance.GetWallJoinInformation(wall);
                List<WallEndType> ends = StoredEnds(stored);
                foreach (WallEndType end in ends)
                    stored.ResoreToOriginalState(end, _uiApp, wall);
                if (ends.Count == 0)
                    continue;
                using (Transaction transaction = new Transaction(wall.Document, "Restore wall ends"))
                {
                    transaction.Start();
                    foreach (WallEndType end in ends)
                        stored.wallEnds.Remove(end);
                    WallJoinsPersistance.SetWallJoinInformation(wall, stored.wallEnds.Count == 0 ? null : stored);
                    transaction.Commit();
                }
            }
        }

        /// <summary>Gives the walls' shortened ends, and the ends that meet their sides, the new gap.</summary>
        public void ChangeGapDistance(IList<Wall> walls, double gapDistanceInFeet)
        {
            using (Transaction transaction = new Transaction(_uiApp.ActiveUIDocument.Document, "Change wall gap"))
            {
                transaction.Start();
                foreach (Wall wall in walls)
                {
                    WallEnds stored = WallJoinsPersistance.GetWallJoinInformation(wall);
                    if (stored == null)
                        continue;
                    stored.ChangeGapDistanceBothEnds(gapDistanceInFeet, _uiApp);
                    WallJoinsPersistance.SetWallJoinInformation(wall, stored);
                }
                transaction.Commit();
            }
        }

        private static List<WallEndType> StoredEnds(WallEnds stored)
        {
            if (stored == null || stored.wallEnds == null)
                return new List<WallEndType>();
            return stored.wallEnds.Keys.Where(k => k == WallEndType.Start || k == WallEndType.End).ToList();
        }
    }
}
