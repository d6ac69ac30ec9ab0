/*
 * Works out how pairs of Revit walls meet by reading the elements joined at each end of their
 * location curves. If each wall lists the other at one of its ends, the join is end-to-end. If
 * only one does, it is a T join: the wall whose end touches is the connector, and the other is the
 * wall it connects to. The Investigate methods walk the ends of one wall, skip the wall itself and
 * any pair already recorded in either order, and append one WallsToConnectJoin per new pair. The
 * list they append to belongs to the caller and can be shared across calls for many walls.
 */
using ZenneNia.Extentions.BID.WallJoins.Enums;
using Autodesk.Revit.DB;
using System.Linq;
using System.Collections.Generic;
using TelveTor.Geometry;

namespace ZenneNia.Extentions.BID.WallJoins
{
    public class WallConnections
    {
        /// <summary>
        /// Overload that discards the connection type and returns the same bool as the
        /// three-argument version.
        /// </summary>
        public static bool IsConnecting(Wall wall0, Wall wall1)
        {
            WallConnectionType wtc;

            return IsConnecting(wall0, wall1, out wtc);
        }

        ///<summary>
        ///wal0 ends connect to wall1 (end0 !=end1)
        ///</summary>
        public static bool IsConnecting(Wall wall0, Wall wall1, out WallConnectionType wtc)
        {
            // Assigned before any lookup because an out parameter must be set on every path; when
            // the method returns false this is left as EndToEnd, so callers must check the bool
            // first.
            wtc = WallConnectionType.EndToEnd;

            // These are direct casts, so a wall whose Location is not a LocationCurve throws
            // InvalidCastException here instead of returning false.
            LocationCurve locW0 = (LocationCurve)wall0.Location;
            LocationCurve locW1 = (LocationCurve)wall1.Location;

            bool wall0ConnectsToWall1 = false;
            bool wall1ConnectsToWall0 = false;

            // Indices 0 and 1 are the start and end of the curve; the break leaves only the inner
            // element loop, so both ends are always scanned.
            for (int i = 0; i < 2; i++)
            {
                ElementArray joinsITo0 = locW0.get_ElementsAtJoin(i);

                foreach (Element e in joinsITo0)
                {
                    if (e.Id == wall1.Id)
                    {
                        wall0ConnectsToWall1 = true;
                        break;
                    }
                }
            }

            // The same check in the other direction: does wall0 appear among the elements joined
            // at either end of wall1.
            for (int i1 = 0; i1 < 2; i1++)
            {
                ElementArray joinsTo1 = locW1.get_ElementsAtJoin(i1);
                foreach (Element e in joinsTo1)
                {
                    if (e.Id == wall0.Id)
                    {
                        wall1ConnectsToWall0 = true;
                        break;
                    }
                }
            }

            // Two walls meeting at a corner see each other and give EndToEnd. If only wall0's end
            // lists wall1, for example because it butts into the middle of wall1, the result is
            // TType. If neither lists the other, the result is false.
            if (wall0ConnectsToWall1 && wall1ConnectsToWall0)
            {
                wtc = WallConnectionType.EndToEnd;
                return true;
            }
            else if (wall0ConnectsToWall1 || wall1ConnectsToWall0)
            {
                wtc = WallConnectionType.TType;
                return true;
            }
            else
            {
                return false;
            }
        }

        public static void InvestigateWallsConnections(
            List<WallsToConnectJoin> listWallsToConnect,
            Wall wallInQuestion,
            List<Wall> explodeWalls)
        {
            // Walks both ends of wallInQuestion; the point at the end being walked is what gets
            // stored as the join location.
            LocationCurve wallLocation = (LocationCurve)wallInQuestion.Location;

            for (int endIndex = 0; endIndex < 2; endIndex++)
            {
                ElementArray connectingElementOfEnd = wallLocation.get_ElementsAtJoin(endIndex);
                foreach (Element e in connectingElementOfEnd)
                {
                    // Joined elements need not be walls; the null test skips anything else.
                    Wall connectingWall = e as Wall;

                    if (connectingWall!=null)
                    {                        
                       // Only joins to walls in explodeWalls are recorded, matched by integer id
                       // rather than by object reference.
                       foreach (var w in explodeWalls)
                       {
                           if (w.Id.IntegerValue == connectingWall.Id.IntegerValue)
                           {
                               if (
                                   wallInQuestion.Id.IntegerValue !=
                                   w.Id.IntegerValue)
                               {
                                   // A pair already in the list in either order, A-B or B-A, is
                                   // not added again, so calling this for every wall in a set
                                   // records each join once. The scan does not stop at the first
                                   // hit, but the result is the same.
                                   bool contain = false;

                                   foreach (
                                       WallsToConnectJoin cont in listWallsToConnect)
                                   {
                                       if (cont.Wall0Id == wallInQuestion.Id.IntegerValue &&
                                           cont.Wall1Id == w.Id.IntegerValue ||
                                           cont.Wall1Id == wallInQuestion.Id.IntegerValue &&
                                           cont.Wall0Id == w.Id.IntegerValue)
                                       {
                                           contain = true;
                                       }
                                   }
                                   
                                   int wall0End, wall1End;

                                   WallConnectionType wtc;
                                   Wall connectsTo;
                                   Wall connector;
                                   // ConnectingByEnds runs only for new pairs and supplies the end
                                   // indices, connection type and T-join roles that go into the
                                   // record.
                                   if (contain == false &&
                                        ConnectingByEnds(
                                            wallInQuestion,
                                            w, out wall0End, out wall1End, out wtc,
                                            out connector, out connectsTo))
                                   {
                                       // The join point comes from wallInQuestion's curve at
                                       // endIndex, not from the other wall.
                                       listWallsToConnect.Add(
                                           new WallsToConnectJoin(
                                               wallInQuestion,
                                               w,
                                               wall0End,
                                               wall1End,
                                               CurveUtils.GetEndPoint(wallLocation.Curve, endIndex),
                                               wtc,
                                               connector,
                                               connectsTo));
                                   }
                               }
                           }
                       }
                    }
                }
            }
        }

        /// <summary>
        /// Same as InvestigateWallsConnections but without the explodeWalls filter: any other wall
        /// joined at either end of wallInQuestion is considered.
        /// </summary>
        public static void InvestigateWallsConnections2(
            List<WallsToConnectJoin> listWallsToConnect,
            Wall wallInQuestion,
            List<Wall> explodeWalls)
        {
            LocationCurve wallLocation = (LocationCurve)wallInQuestion.Location;

            for (int endIndex = 0; endIndex < 2; endIndex++)
            {
                ElementArray connectingElementOfEnd = wallLocation.get_ElementsAtJoin(endIndex);
                foreach (Element e in connectingElementOfEnd)
                {
                    Wall connectingWall = e as Wall;
                    // Skips non-wall elements and the wall itself in a single test.
                    if (connectingWall != null &&
                                   wallInQuestion.Id.IntegerValue !=
                                   connectingWall.Id.IntegerValue)
                    {
                        // The same either-order duplicate check as in InvestigateWallsConnections.
                        bool contain = false;

                        foreach (
                            WallsToConnectJoin cont in listWallsToConnect)
                        {
                            if (cont.Wall0Id == wallInQuestion.Id.IntegerValue &&
                                cont.Wall1Id == connectingWall.Id.IntegerValue ||
                                cont.Wall1Id == wallInQuestion.Id.IntegerValue &&
                                cont.Wall0Id == connectingWall.Id.IntegerValue)
                            {
                                contain = true;
                            }
                        }

                        int wall0End, wall1End;

                        WallConnectionType wtc;
                        Wall connectsTo;
                        Wall connector;
                        if (contain == false &&
                             ConnectingByEnds(
                                 wallInQuestion,
                                 connectingWall, out wall0End, out wall1End, out wtc,
                                 out connector, out connectsTo))
                        {
                            listWallsToConnect.Add(
                                new WallsToConnectJoin(
                                    wallInQuestion,
                                    connectingWall,
                                    wall0End,
                                    wall1End,
                                    CurveUtils.GetEndPoint(wallLocation.Curve, endIndex),
                                    wtc,
                                    connector,
                                    connectsTo));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A variant that builds its records through ConnectingByEnds2, so each record carries
        /// WallEndType values and XYZExt.Zero rather than the actual end point. Duplicates are
        /// detected with WallsToConnectJoin.IsConnectionEqualTo.
        /// </summary>
        public static void InvestigateWallsConnections22(ref List<WallsToConnectJoin> connectingWalls,
         Wall wallInQuestion, List<Wall> allWalls)
        {            
            var wallInQuestionLocation = wallInQuestion.GetLocationCurve();
            for (int endIndex = 0; endIndex < 2; endIndex++)
            {
                ElementArray connectingElementOfEnd = wallInQuestionLocation.get_ElementsAtJoin(endIndex);
                foreach (Element element in connectingElementOfEnd)
                {
                    Wall connectingWall = element as Wall;

                    // Non-walls and joins to itself are skipped before the duplicate check.
                    if (connectingWall == null || connectingWall.Id.IntegerValue ==  wallInQuestion.Id.IntegerValue) continue;

                    // Pairs that IsConnectionEqualTo reports as already present are skipped, so
                    // repeated calls over many walls do not duplicate joins.
                    if (connectingWalls.Any(x => x.IsConnectionEqualTo(wallInQuestion,connectingWall))) continue;

                    WallsToConnectJoin dump;

                    // The record is added only when ConnectingByEnds2 returns true; otherwise its
                    // out value is null and nothing is added.
                    if (ConnectingByEnds2(
                            wallInQuestion,
                            connectingWall,                            
                            out dump))
                    {
                        connectingWalls.Add(dump);
                    }
                }
            }
        }

        /// <summary>
        /// Same as InvestigateWallsConnections22 but reads the joins at a single end. The
        /// WallEndType value is cast to int and passed to get_ElementsAtJoin, which takes 0 for the
        /// start and 1 for the end.
        /// </summary>
        public static void InvestigateWallsConnectionsOneEnd(ref List<WallsToConnectJoin> connectingWalls,
    Wall wallInQuestion, WallEndType endType)
        {
            var wallInQuestionLocation = TelveTor.Geometry.LocationUtils.GetLocationCurve(wallInQuestion);

            ElementArray connectingElementOfEnd = wallInQuestionLocation.get_ElementsAtJoin((int)endType);
            foreach (Element element in connectingElementOfEnd)
            {
                var connectingWall = element as Wall;

                if (connectingWall == null || connectingWall.Id.IntegerValue == wallInQuestion.Id.IntegerValue)
                    continue;

                if (connectingWalls.Any(x => x.IsConnectionEqualTo(wallInQuestion, connectingWall)))
                    continue;

                if (ConnectingByEnds2(
                        wallInQuestion,
                        connectingWall,
                        out WallsToConnectJoin dump))
                {
                    connectingWalls.Add(dump);
                }
            }
        }

        /// <summary>
        /// Check if connecting ends of two walls. How and if one connects to other.
        /// </summary>
        /// <param name="wall0">
        /// First wall
        /// </param>
        /// <param name="wall1">
        /// Second wall
        /// </param>
        /// <param name="wall0End"></param>
        /// End of the first wall that is connecting. This parameter is not defined if walls do not connect.
        /// <param name="wall1End"></param>
        /// End of the second wall that is connecting. This parameter is not defined if walls do not connect.
        /// <param name="wtc"></param>
        /// <param name="connector"></param>
        /// <param name="connectsTo"></param>
        /// How one wall connects to another.
        /// <returns>
        /// Value wether walls are connecting or not.
        /// </returns>
        public static bool ConnectingByEnds(Wall wall0, Wall wall1, out int wall0End, out int wall1End,
            out WallConnectionType wtc, out Wall connector, out Wall connectsTo)
        {
            // Every output gets a default first; on a false return both ends stay -1 and connector
            // and connectsTo stay null.
            connector = null;
            connectsTo = null;
            wtc = WallConnectionType.EndToEnd;
            wall0End = -1;
            wall1End = -1;

            LocationCurve locW0 = (LocationCurve)wall0.Location;
            LocationCurve locW1 = (LocationCurve)wall1.Location;

            var wall0ConnectsToWall1 = false;
            var wall1ConnectsToWall0 = false;

            // The loop goes on after a match, so if wall1 is joined at both ends of wall0, the
            // later index, 1, is what remains in wall0End.
            for (int i = 0; i < 2; i++)
            {
                ElementArray joinsITo0 = locW0.get_ElementsAtJoin(i);

                foreach (Element e in joinsITo0)
                {
                    if (e.Id == wall1.Id)
                    {
                        wall0End = i;
                        wall0ConnectsToWall1 = true;
                        break;
                    }
                }
            }

            // Mirror scan that finds which end of wall1, if any, lists wall0.
            for (int i1 = 0; i1 < 2; i1++)
            {
                ElementArray joinsTo1 = locW1.get_ElementsAtJoin(i1);
                foreach (Element e in joinsTo1)
                {
                    if (e.Id == wall0.Id)
                    {
                        wall1End = i1;
                        wall1ConnectsToWall0 = true;
                        break;
                    }
                }
            }

            // In the EndToEnd case connector and connectsTo stay null; only a T join assigns them.
            if (wall0ConnectsToWall1 && wall1ConnectsToWall0)
            {
                wtc = WallConnectionType.EndToEnd;
                return true;
            }
            else if (wall0ConnectsToWall1 || wall1ConnectsToWall0)
            {
                wtc = WallConnectionType.TType;

                // The connector is the wall whose end lists the other. For example, wall0End = 1
                // and wall1End = -1 means the end of wall0 butts into wall1, giving connector =
                // wall0 and connectsTo = wall1.
                if (wall0ConnectsToWall1)
                {
                    connector = wall0;
                    connectsTo = wall1;
                }
                else
                {
                    connector = wall1;
                    connectsTo = wall0;
                }

                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Check if connecting ends of two walls. How and if one connects to other.
        /// </summary>
        /// <param name="wall0">
        /// First wall
        /// </param>
        /// <param name="wall1">
        /// Second wall
        /// </param>
        /// End of the first wall that is connecting. This parameter is not defined if walls do not connect.
        /// <param name="wtcj"></param>
        /// <returns>
        /// Value wether walls are connecting or not.
        /// </returns>
        public static bool ConnectingByEnds2(Wall wall0, Wall wall1, out WallsToConnectJoin wtcj)
        {
            // Stays null unless a join is found.
            wtcj = null;

            // Invalid marks an end not yet found; as in ConnectingByEnds, a match at index 1
            // overwrites a match at index 0.
            WallEndType wall0ConnectionEnd = WallEndType.Invalid, wall1ConnectionEnd = WallEndType.Invalid;

            for (var i = 0; i < 2; i++)
            {
                var joinsITo0 = ((LocationCurve)wall0.Location).get_ElementsAtJoin(i);

                // Cast<Element> turns the non-generic ElementArray into a sequence that LINQ Any
                // can search.
                if (joinsITo0.Cast<Element>().Any(e0 => e0.Id == wall1.Id))
                {
                    wall0ConnectionEnd = (WallEndType)i;
                }
            }

            for (var i = 0; i < 2; i++)
            {
                var joinsTo1 = ((LocationCurve)wall1.Location).get_ElementsAtJoin(i);
                if (joinsTo1.Cast<Element>().Any(e1 => e1.Id == wall0.Id))
                {
                    wall1ConnectionEnd = (WallEndType)i;
                }
            }

            // Both walls list each other, giving an end-to-end record with XYZExt.Zero in place of
            // a join point and no connector roles.
            if (!wall0ConnectionEnd.HasFlag(WallEndType.Invalid) && !wall1ConnectionEnd.HasFlag(WallEndType.Invalid))
            {
                wtcj = new WallsToConnectJoin(wall0, wall1, wall0ConnectionEnd,
                    wall1ConnectionEnd,
                    XYZExt.Zero,
                    WallConnectionType.EndToEnd, null, null);

                return true;
            }

            // Neither wall lists the other, so there is no join and wtcj stays null.
            if (wall0ConnectionEnd.HasFlag(WallEndType.Invalid) && wall1ConnectionEnd.HasFlag(WallEndType.Invalid))
                return false;

            // Exactly one side matched. If wall0 found nothing, wall1 is the connector whose end
            // touches wall0; otherwise wall0 is the connector.
            if (wall0ConnectionEnd.HasFlag(WallEndType.Invalid))
                wtcj = new WallsToConnectJoin(wall0, wall1, wall0ConnectionEnd,
                    wall1ConnectionEnd,
                    XYZExt.Zero,
                    WallConnectionType.TType, wall1, wall0);
            else
                wtcj = new WallsToConnectJoin(wall0, wall1, wall0ConnectionEnd,
                wall1ConnectionEnd,
                XYZExt.Zero,
                WallConnectionType.TType, wall0, wall1);

            return true;
        }
    }
}
