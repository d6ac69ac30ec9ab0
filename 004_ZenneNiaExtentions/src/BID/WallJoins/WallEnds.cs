/*
 * Records one wall's id, its location curve and per-end join information keyed by end type (Start,
 * End, Midlle), and makes the Revit edits that reverse, re-disjoin or re-gap those ends. Reverse
 * and LengthenOrShorthenAlreadyDisjoined first call ResoreToOriginalState, which restores this
 * wall and its joined walls through a chain of separately committed transactions. They then apply
 * the opposite shortening mode through WallJoinsManager in one more transaction. Gap changes
 * measure the current distance from a shortened end to the nearer side face of a joined wall and
 * move the end by the difference. Every edit starts its own transactions, so callers must not have
 * one open. Records for partner walls are read from, and for middle joins written back to,
 * WallJoinsPersistance.
 */
using System;
using System.Xml.Serialization;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using ZenneNia.Extentions.Common.FormSettings;
using Autodesk.Revit.DB;
using TelveTor.Geometry;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.BID.WallJoins
{
    public class WallEnds
    {
        public double Ver = 1.0;
        public Curve Lc;
        public ElementId Id;
        /// <summary>
        /// Join data for each end, keyed by end type. It stays null until the first
        /// AddWallEndInformation, which is why every lookup checks for null first.
        /// </summary>
        public SerializableDictionary<WallEndType, WallEndInformation> wallEnds;

         
        /// <summary>
        /// Leaves every field except Ver unset, and wallEnds null.
        /// </summary>
        public WallEnds()
        {
            
        }

        public WallEnds(Wall wall)
        {

            this.Id = wall.Id;
            this.Lc = LocationUtils.GetLocationCurveCurve(wall);
        }

        public void SetLocationCurve(Curve locationCurve)
        {
            this.Lc = locationCurve;
        }

        /// <summary>
        /// Stores wei under its own EndType and replaces any earlier entry for that end. The
        /// dictionary is created on first use.
        /// </summary>
        internal void AddWallEndInformation(WallEndInformation wei)
        {
            if (this.wallEnds == null)
            {
                this.wallEnds = new SerializableDictionary<WallEndType, WallEndInformation>();
            }

            if (wallEnds.ContainsKey(wei.EndType))
            {
                wallEnds[wei.EndType] = wei;
            }
            else
            {
                wallEnds[wei.EndType] = wei;
            }
        }

        /// <summary>
        /// Flips a recorded end between shortened and lengthened. It does nothing when the end has
        /// no record, or when IsShorthenedAndConnectingShorthenedToo is true. After the restore, a
        /// shortened end is redone with LenthenOneEnd and a lengthened one with ShorthenOneEnd,
        /// both with gap 0. If neither flag is set, the final transaction commits with no change.
        /// </summary>
        public void  Reverse(WallEndType endType, UIApplication uiApp, bool useTypeConfig = false)
        {
            if (this.wallEnds != null && this.wallEnds.ContainsKey(endType) && this.wallEnds[endType] != null)
            {
                if (wallEnds[endType].IsShorthenedAndConnectingShorthenedToo(uiApp.ActiveUIDocument.Document))
                    return;

                var wall = WallUtilities.GetWall(this.Id, uiApp.ActiveUIDocument.Document);
                // The restore starts and commits its own transactions, so it has to run before
                // t.Start: Revit refuses to start a transaction while another is open on the
                // document.
                this.ResoreToOriginalState(endType, uiApp, wall);

                var doc = uiApp.ActiveUIDocument.Document;
                Transaction t = new Transaction(doc, "aa");
                t.Start();

                WallJoinsManager wjm = new WallJoinsManager(uiApp);
                if (wallEnds[endType].Shortened)
                {
                    wjm.DisallowWallJoinsToOneEnd(wall, 0, WallShorteningType.LenthenOneEnd, endType, false, true);
                }
                else if (wallEnds[endType].Lengthened)
                {
                     wjm.DisallowWallJoinsToOneEnd(wall, 0, WallShorteningType.ShorthenOneEnd, endType, false, true);
                }

                
                t.Commit();
            }
        }

        /// <summary>
        /// Runs six steps, reusing one Transaction object that is started and committed six times.
        /// The steps are: restore the recorded original state; allow the join at this end; allow
        /// joins at the partner walls' recorded ends; regenerate and disallow this end's join;
        /// allow it again; and nudge the wall.
        /// </summary>
        public void ResoreToOriginalState(WallEndType endType, UIApplication uiApp, Wall wall)
        {
            var doc = uiApp.ActiveUIDocument.Document;
            Transaction t = new Transaction(doc, "aa");
            t.Start();
            // Restores this end and every partner's recorded end. Any exception in there is
            // swallowed, so this step never aborts the sequence.
            this.RestoreOriginalJoinedStateNoAllow(endType, uiApp);

            t.Commit();
            t.Start();
            WallUtilities.AllowWallJoinAtEnd(wall, endType);
            t.Commit();

            t.Start();
            this.AllowJoining(endType, uiApp);
            t.Commit();

            t.Start();
            uiApp.ActiveUIDocument.Document.Regenerate();
            // The document is regenerated first, so the disallow works on the model as updated by
            // the preceding commits. The next transaction allows the join again.
            WallUtilities.DisallowWallJoinAtEnd(wall, endType);
            t.Commit();

            t.Start();
            WallUtilities.AllowWallJoinAtEnd(wall, endType);
            t.Commit();

            t.Start();
            try
            {
                // Moves the wall 0.0001 ft along its own direction. For a non-line location curve
                // the "as Line" cast gives null, and the resulting exception is caught, so such
                // walls are not moved.
                wall.Location.Move(((TelveTor.Geometry.LocationUtils.GetLocationCurveCurve(wall) as Autodesk.Revit.DB.Line).Direction * 0.0001));
            }
            catch
            { }
            t.Commit();


        }
        


        /// <summary>
        /// Same as RestoreOriginalJoinedStateNoAllow, except that each partner's join is allowed
        /// before its record is restored. Exceptions are not caught here, and a missing endType key
        /// throws from the indexer.
        /// </summary>
        private void RestoreOriginalJoinedState(WallEndType endType, UIApplication uiApp)
        {
            this.wallEnds[endType].RestoreOriginal(this.Id, uiApp, endType);

            foreach (IdWallEndType item in this.wallEnds[endType].JoinsTo)
            {
                Wall wall = item.GetWall(uiApp.ActiveUIDocument.Document);
                if (wall != null)
                {
                    WallUtilities.AllowWallJoinAtEnd(wall, item.EndType);

                    WallEnds label = Common.Controls.Modify2MenuCommands.WallJoinsPersistance.GetWallJoinInformation(wall);
                    // The partner's end is restored only when that wall has stored join
                    // information containing the end it joined with.
                    if (label != null && label.wallEnds.ContainsKey(item.EndType))
                    {
                        label.wallEnds[item.EndType].RestoreOriginal(label.Id, uiApp, item.EndType);
                    }

                }

            }


        }

        /// <summary>
        /// Restores this end and then each partner's recorded end. Partners whose wall can no
        /// longer be found are skipped. Any exception, including a missing endType key, is
        /// swallowed and stops the remaining partners.
        /// </summary>
        private void RestoreOriginalJoinedStateNoAllow(WallEndType endType, UIApplication uiApp)
        {
            try
            {
                this.wallEnds[endType].RestoreOriginal(this.Id, uiApp, endType);

                foreach (IdWallEndType item in this.wallEnds[endType].JoinsTo)
                {
                    Wall wall = item.GetWall(uiApp.ActiveUIDocument.Document);
                    if (wall != null)
                    {
                        WallEnds label = Common.Controls.Modify2MenuCommands.WallJoinsPersistance.GetWallJoinInformation(wall);
                        if (label != null && label.wallEnds.ContainsKey(item.EndType))
                        {
                            label.wallEnds[item.EndType].RestoreOriginal(label.Id, uiApp, item.EndType);
                        }

                    }

                }
            }
            catch { }

        }

        /// <summary>
        /// Allows the join at each partner's recorded end, skipping partners whose wall is no
        /// longer in the document. This throws if endType has no record.
        /// </summary>
        private void AllowJoining(WallEndType endType, UIApplication uiApp)
        {
            foreach (IdWallEndType item in this.wallEnds[endType].JoinsTo)
            {
                Wall wall = item.GetWall(uiApp.ActiveUIDocument.Document);
                if (wall != null)
                {
                    WallUtilities.AllowWallJoinAtEnd(wall, item.EndType);
                }

            }

        }


        /// <summary>
        /// Switches an already disjoined end to the requested mode, reusing the end's stored
        /// GapDistance. It returns without touching the model when: the end has no record; the
        /// requested mode is already applied (Shortened with ShorthenOneEnd, or Lengthened with
        /// LenthenOneEnd); or shortening is requested while IsShorthenedAndConnectingShorthenedToo
        /// is true.
        /// </summary>
        internal void LengthenOrShorthenAlreadyDisjoined(double gapDistanceInFeet, WallShorteningType shorteningType, WallEndType endType, UIApplication uiApp)
        {
            if (this.wallEnds != null && this.wallEnds.ContainsKey(endType) && this.wallEnds[endType] != null)
            {

                if (wallEnds[endType].IsShorthenedAndConnectingShorthenedToo(uiApp.ActiveUIDocument.Document)
                    && shorteningType == WallShorteningType.ShorthenOneEnd)
                    return;

                if (wallEnds[endType].Shortened && shorteningType == WallShorteningType.ShorthenOneEnd)
                {
                    return;
                }

                if (wallEnds[endType].Lengthened && shorteningType == WallShorteningType.LenthenOneEnd)
                {
                    return;
                }

                var wall = WallUtilities.GetWall(this.Id, uiApp.ActiveUIDocument.Document);
                this.ResoreToOriginalState(endType, uiApp, wall);

                var doc = uiApp.ActiveUIDocument.Document;
                Transaction t = new Transaction(doc, "aa");
                t.Start();

                WallJoinsManager wjm = new WallJoinsManager(uiApp);
                // Only the crossing cases reapply anything. If the end is flagged neither
                // shortened nor lengthened, the restore above has already run and nothing is
                // reapplied.
                if (wallEnds[endType].Shortened && shorteningType == WallShorteningType.LenthenOneEnd)
                {
                    wjm.DisallowWallJoinsToOneEnd(wall, wallEnds[endType].GapDistance, WallShorteningType.LenthenOneEnd, endType, false, true);
                }
                else if (wallEnds[endType].Lengthened && shorteningType == WallShorteningType.ShorthenOneEnd)
                {
                    wjm.DisallowWallJoinsToOneEnd(wall, wallEnds[endType].GapDistance, WallShorteningType.ShorthenOneEnd, endType, false, true);
                }

                
                t.Commit();
               
            }        
        }

        /// <summary>
        /// Start and End are moved on this wall itself. For Midlle, the new gap is passed to the
        /// recorded ends of the walls joined to this wall's middle.
        /// </summary>
        internal void ChangeGapDistanceBothEnds(double newGapDistance, UIApplication uiApp)
        {
            this.ChangeGapDistanceOneEnd(newGapDistance, WallEndType.Start, uiApp, true);
            this.ChangeGapDistanceOneEnd(newGapDistance, WallEndType.End, uiApp, true);
            this.ChangeGapDistanceOneEndMidlle(newGapDistance, WallEndType.Midlle, uiApp);
        }

        /// <summary>
        /// Acts only on ends flagged Shortened. It measures the current gap and moves the end by
        /// the difference. For example, new 0.5 ft and measured 0.3 ft shortens by 0.2 ft; new 0.2
        /// ft and measured 0.3 ft gives -0.1, which lengthens by 0.1 ft.
        /// </summary>
        private void ChangeGapDistanceOneEnd(double newGapDistance, WallEndType endType, UIApplication uiApp, bool firstTime = true)
        {
            if (this.wallEnds != null && this.wallEnds.ContainsKey(endType) && this.wallEnds[endType] != null)
            {
                double endDistance = 0;
                double gapDistance = newGapDistance - wallEnds[endType].GapDistance;

                if ( this.wallEnds[endType].Shortened)
                {
                    Wall wall = WallUtilities.GetWall(this.Id, uiApp.ActiveUIDocument.Document);
                    endDistance = this.RecalculateGapDistance(wall, endType, uiApp);
                    // -1 means no gap could be measured, and the wall is left as it is.
                    if (endDistance != -1)
                    {
                        gapDistance = newGapDistance - endDistance;
                        if (wall != null)
                        {
                            XYZ point = null;
                            if (gapDistance > 0)
                            {
                                point = WallUtilities.MakeWallShorter(wall, (int)endType, gapDistance, uiApp.ActiveUIDocument.Document);
                            }
                            else
                            {
                                gapDistance = Math.Abs( gapDistance);
                                point = WallUtilities.MakeWallLonger(wall, (int)endType, gapDistance, uiApp.ActiveUIDocument.Document);
                            }
                            // The stored gap is updated only when the shorten or lengthen helper
                            // returns a point, so a failed move keeps the old value.
                            if (point != null)
                            {
                                wallEnds[endType].GapDistance = newGapDistance;
                            }

                        }
                    }
                }
            }        
        }

        /// <summary>
        /// For each wall joined at this wall's middle, re-gaps that wall's own recorded end and
        /// saves its updated record back to the wall. Partners without stored information are
        /// skipped.
        /// </summary>
        private void ChangeGapDistanceOneEndMidlle(double newGapDistance, WallEndType endType, UIApplication uiApp)
        {
            if (this.wallEnds != null && this.wallEnds.ContainsKey(endType) && this.wallEnds[endType] != null && endType == WallEndType.Midlle)
            {
 
                foreach (IdWallEndType item in this.wallEnds[endType].JoinsTo)
                {
                    Wall wall = item.GetWall(uiApp.ActiveUIDocument.Document);
                    if (wall != null)
                    {

                        WallEnds label = Common.Controls.Modify2MenuCommands.WallJoinsPersistance.GetWallJoinInformation(wall);
                        if (label != null)
                        {
                            label.ChangeGapDistanceOneEnd(newGapDistance, item.EndType, uiApp, false);
                            Common.Controls.Modify2MenuCommands.WallJoinsPersistance.SetWallJoinInformation(wall, label);
                        }
                       
                    }

                }
            }        
        }

        /// <summary>
        /// Measures the current gap at a shortened end. It returns -1 if the end point is null, if
        /// this wall is not straight, or if the first partner with a non-null projection fails both
        /// alignment tests. Later partners are not tried in that last case.
        /// </summary>
        private double RecalculateGapDistance(Wall wall, WallEndType endType, UIApplication uiApp)
        {
            XYZ wallEndPoint = WallUtilities.GetWallEndPoint(wall, (int)endType);
            LocationCurve wallOne_lCurve = LocationUtils.GetLocationCurve(wall);

            if (wallEndPoint != null)
            {
                foreach (IdWallEndType item in this.wallEnds[endType].JoinsTo)
                {
                    Wall wallTwo = item.GetWall(uiApp.ActiveUIDocument.Document);
                    if (wallTwo == null)
                        continue;
                    LocationCurve wallTwo_lCuvre = LocationUtils.GetLocationCurve(wallTwo);

                    // The partner's curve is lengthened before projecting, so an end point beyond
                    // the partner's own extent still gets a projection point.
                    Curve wallTwo_cuvreLengthaned = WallUtilities.LengthenCurve(wallTwo_lCuvre.Curve, uiApp.ActiveUIDocument.Document);

                    XYZ intersectionPoint = ProjectionUtils.GetPointProjected(wallTwo_cuvreLengthaned, wallEndPoint);

                    if (intersectionPoint != null)
                    {
                        XYZ vectorIntersectionAndSelected = VectorUtils.GetVector(wallEndPoint, intersectionPoint);

                        if (!(wallOne_lCurve.Curve is Line))
                            return -1;
                        XYZ wall0_direction = (wallOne_lCurve.Curve as Line).Direction;
                        // The vector from the end point to the projection must match this wall's
                        // direction or its reverse, which means the partner lies on this wall's
                        // axis.
                        if (vectorIntersectionAndSelected.IsAlmostEqualTo(wall0_direction) || vectorIntersectionAndSelected.IsAlmostEqualTo(wall0_direction.Negate()))
                        {

                            var gapDistance = this.GetGapDistanceBetweenWalls(wall, wallTwo, endType, item.EndType, uiApp);

                            return gapDistance;

                        }
                        else
                        {
                            // Fallback: intersect this wall's unbound axis with the partner's line
                            // and repeat the direction test. Exceptions are swallowed and lead to
                            // -1.
                            try
                            {
                                  // try to intersect unbound lines
                                Line lineUnboundSelected = wallTwo_lCuvre.Curve as Line;
                                if (lineUnboundSelected != null)
                                {
                                    Line lineUnboundWallOne = LineUtils.NewLineUnbound(CurveUtils.GetEndPoint(wallOne_lCurve.Curve, 0), VectorUtils.GetVector(CurveUtils.GetEndPoint(wallOne_lCurve.Curve, 0), CurveUtils.GetEndPoint(wallOne_lCurve.Curve, 1)));

                                    if (wallTwo_lCuvre.Curve is Line)
                                    {
                                        intersectionPoint = IntersectionUtils.GetLinesIntersectionPoint(lineUnboundWallOne, wallTwo_lCuvre.Curve as Line);
                                        if (intersectionPoint != null)
                                        {
                                            vectorIntersectionAndSelected = VectorUtils.GetVector(wallEndPoint, intersectionPoint);
                                            wall0_direction = (wallOne_lCurve.Curve as Line).Direction;
                                            if (vectorIntersectionAndSelected.IsAlmostEqualTo(wall0_direction) || vectorIntersectionAndSelected.IsAlmostEqualTo(wall0_direction.Negate()))
                                            {
                                                var gapDistance = this.GetGapDistanceBetweenWalls(wall, wallTwo, endType, item.EndType, uiApp);

                                                return gapDistance;
                                            }

                                        }
                                    }
                                }

                            }
                            catch
                            { }



                            return -1;
                        }
                    }
                }
            }


            return -1;
        }

        /// <summary>
        /// Intersects wall0's unbound axis with both side-face planes of wall1 and returns the
        /// distance from wall0's chosen end to the nearer intersection. For example, if wall1 is
        /// 0.5 ft thick and wall0's end is 0.2 ft from its near face, the two distances are 0.2 and
        /// 0.7 and the method returns 0.2.
        /// </summary>
        private double GetGapDistanceBetweenWalls(Wall wall0, Wall wall1, WallEndType wall0EndType, WallEndType wall1EndType, UIApplication uiApp)
        {
            LocationCurve wall0_lCurve = LocationUtils.GetLocationCurve(wall0);

            Plane plane1;
            Plane plane2;

            WallUtilities.GetWallSideFacesPlanes(wall1, out plane1, out plane2);

            Curve wall0CurveUnbound = WallUtilities.MakeCurveUnbound(wall0_lCurve.Curve, uiApp.ActiveUIDocument.Document);
            // Raw (non-normalized) parameters 0 and 1 give two points on the unbound axis, which
            // define the line passed to the plane intersections.
            XYZ wall0CurveUnbound_StartPoint = wall0CurveUnbound.Evaluate(0, false);
            XYZ wall0CurveUnbound_EndPoint = wall0CurveUnbound.Evaluate(1, false);

            XYZ intersectionPoint = IntersectionUtils.LinePlaneIntersection(plane1.Normal, plane1.Origin, wall0CurveUnbound_StartPoint, wall0CurveUnbound_EndPoint);

            XYZ intersectionPoint2 = IntersectionUtils.LinePlaneIntersection(plane2.Normal, plane2.Origin, wall0CurveUnbound_StartPoint, wall0CurveUnbound_EndPoint);

            XYZ wall0StartPoint = CurveUtils.GetEndPoint(wall0_lCurve.Curve, (int)wall0EndType);

            double distance = wall0StartPoint.DistanceTo(intersectionPoint);
            double distance2 = wall0StartPoint.DistanceTo(intersectionPoint2);

            if (distance < distance2)
            {
                return distance;
            }

            return distance2;

        }
    }



}
