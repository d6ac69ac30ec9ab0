/*
 * Static helpers for cutting openings in Revit hosts: they find where a line enters and leaves a
 * beam or host, tidy a cut's element list, work out a family's rotation and write sizes onto the
 * inserted opening family. The intersection helpers build lists of face and point tuples, and
 * FindNearestFacesToLineEndPoints cuts each list down to two using GetFaceNearestToPoint. The host
 * helpers replace the caller's ref lists only when both sides of the host are hit. Most methods
 * catch every exception and carry on, so their outputs keep whatever they held before the failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using TelveTor.Geometry;
using TelveTor.Utilities;
using ZenneNia.Extentions.BID;
using ZenneNia.Extentions.Common.Openings.Serialization;
using ZenneNia.Extentions.InsertElements.InsertElements;
using ZenneNia.Extentions.BID.WallJoins;
using ZenneNia.Extentions.ExplodeWall;
using TelveTor.ElementUtils;
using Autodesk.Revit.UI.Selection;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// Stateless class: every member is static and works only on its arguments and the Revit
    /// objects passed in.
    /// </summary>
    public static class CommonForPROandSimple
    {
        /// <summary>
        /// Adds two faces and their points to the ref lists: first the one nearest oLine's start,
        /// then the one nearest its end. The lists are only appended to, never cleared. The first
        /// attempt uses FindIntersectionsMethodEPP and keeps its transform. If that gives more than
        /// one point but no two distinct faces come out, nothing is added and the fallback is not
        /// tried.
        /// </summary>
        public static void GetOuterIntersectionDataFromBeam(UIApplication _uiApp, Element beam, Line oLine
            , ref List<XYZ> outerIntersectionPoints, ref List<Tuple<Face, Transform>> outerFaces)
        {
            try
            {
                Transform beam_tr = null;
                List<Face> beamFaces = null;
                List<XYZ> beamIntersectionPoints = IntersectionUtils.FindIntersectionsMethodEPP(oLine, beam, ref beamFaces, _uiApp.ActiveUIDocument.Document.Application, ref beam_tr);

                if (beamIntersectionPoints != null && beamIntersectionPoints.Count > 1)
                {
                    var intersectingFaces = new List<Tuple<Face, XYZ>>();
                    // Pairs face i with point i, so beamFaces must have at least as many entries
                    // as points in the same order. Otherwise the indexing throws, the catch
                    // swallows it and nothing is added.
                    for (int i = 0; i < beamIntersectionPoints.Count; i++)
                    {
                        intersectingFaces.Add(new Tuple<Face, XYZ>(beamFaces[i], beamIntersectionPoints[i]));
                    }

                    intersectingFaces = FindNearestFacesToLineEndPoints(oLine, intersectingFaces);
                    if (intersectingFaces != null && intersectingFaces.Count == 2)
                    {
                        // The transform from the intersection call goes with both faces so the
                        // caller can relate face geometry to the beam's placement.
                        outerFaces.Add(new Tuple<Face, Transform>(intersectingFaces[0].Item1, beam_tr));
                        outerIntersectionPoints.Add(intersectingFaces[0].Item2);

                        outerFaces.Add(new Tuple<Face,Transform>(intersectingFaces[1].Item1, beam_tr));
                        outerIntersectionPoints.Add(intersectingFaces[1].Item2);

                        return;
                    }
                }
                else
                {
                    // Fallback when the first call found fewer than two points. It scans all the
                    // beam's faces and stores a null transform with each face.
                    var beamFacesAll = FaceUtils.GetFacesAll(beam);
                    if (beamFacesAll != null && beamFacesAll.Count > 1)
                    {
                        // Only faces the line crosses exactly once make it into this list.
                        var beamSolidIntersectionPoints = GetIntersectingFaces(oLine, beamFacesAll);
                        if (beamSolidIntersectionPoints != null && beamSolidIntersectionPoints.Count > 1)
                        {
                            beamSolidIntersectionPoints = FindNearestFacesToLineEndPoints(oLine, beamSolidIntersectionPoints);
                            if (beamSolidIntersectionPoints != null && beamSolidIntersectionPoints.Count == 2)
                            {
                                outerFaces.Add(new Tuple<Face, Transform>(beamSolidIntersectionPoints[0].Item1, null));
                                outerIntersectionPoints.Add(beamSolidIntersectionPoints[0].Item2);

                                outerFaces.Add(new Tuple<Face,Transform>(beamSolidIntersectionPoints[1].Item1, null));
                                outerIntersectionPoints.Add(beamSolidIntersectionPoints[1].Item2);
                            }
                        }
                    }
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Returns either an empty list or exactly two entries, start-side first. The second pick
        /// skips the face chosen first. Example: a line from x=0 to x=10 hits face A at x=2, face B
        /// at x=3 and face C at x=8. The first pick is A (distance 2 from the start) and the second
        /// is C (distance 2 from the end).
        /// </summary>
        public static List<Tuple<Face, XYZ>> FindNearestFacesToLineEndPoints(Line oLine, List<Tuple<Face, XYZ>> intersectingFaces)
        {
            var retvalue = new List<Tuple<Face, XYZ>>();

            var tplOne = GetFaceNearestToPoint(CurveUtils.GetEndPoint(oLine, 0), intersectingFaces);
            if (tplOne != null)
            {
                var tplTwo = GetFaceNearestToPoint(CurveUtils.GetEndPoint(oLine, 1), intersectingFaces, tplOne.Item1);
                if (tplTwo != null)
                {
                    retvalue.Add(tplOne);
                    retvalue.Add(tplTwo);
                }
            }

            return retvalue;
        }

        /// <summary>
        /// Linear scan for the entry whose point is closest to point. The strict less-than keeps
        /// the earliest entry on ties. Entries whose face matches ommitFace under
        /// NewWallInformation.IsFacesEqual are skipped. Returns null for an empty list or when
        /// every entry is skipped.
        /// </summary>
        public static Tuple<Face, XYZ> GetFaceNearestToPoint(XYZ point, List<Tuple<Face, XYZ>> facesWithIntersectionPoints, Face ommitFace = null)
        {
            Tuple<Face, XYZ> retvalue = null;
            double distance = double.MaxValue;

            foreach (var tpl in facesWithIntersectionPoints)
            {
                double tmpDist = tpl.Item2.DistanceTo(point);
                if (tmpDist < distance)
                {
                    if (ommitFace != null && NewWallInformation.IsFacesEqual(ommitFace, tpl.Item1))
                    { }
                    else
                    {
                        retvalue = tpl;
                        distance = tmpDist;
                    }
                }
            }

            return retvalue;
        }

        /// <summary>
        /// Tests each face on its own. A face with no intersection, or with two or more, is left
        /// out, so the result may be shorter than beamFaces.
        /// </summary>
        public static List<Tuple<Face, XYZ>> GetIntersectingFaces(Line oLine, List<Face> beamFaces)
        {
            var retvalue = new List<Tuple<Face, XYZ>>();

            foreach (var beamF in beamFaces)
            {
                var ip = IntersectionUtils.GetIntersections(oLine, beamF);
                if (ip != null && ip.Count == 1)
                {
                    retvalue.Add(new Tuple<Face, XYZ>(beamF, ip[0]));
                }
            }

            return retvalue;
        }

        /// <summary>
        /// Returns true when no location line can be found for the beam, so such beams count as
        /// collinear. Returns false if anything throws.
        /// </summary>
        public static bool CheckLocationLineColinearityWithBeamLocationLine(Line oLine, Element beam)
        {
            bool retvalue = false;

            try
            {
                var beamLoc = GetLocationCurveForBeam(beam);
                if (beamLoc != null)
                {
                    retvalue = CurveUtils.IsCollinearCurves(oLine, beamLoc);
                }
                else
                {
                    retvalue = true;
                }
            }
            catch
            { }

            return retvalue;
        }

        public static Line GetLocationCurveForBeam(Element beam)
        {
            Line retvalue = null;

            try
            {
                if (beam.Location != null)
                {
                    if (beam.Location is LocationCurve)
                    {
                        retvalue = (beam.Location as LocationCurve).Curve as Line;
                    }
                    else if (beam is FamilyInstance && beam.Location is LocationPoint)
                    {
                        var fi = beam as FamilyInstance;
                        if (fi != null)
                        {
                            var fiTransform = fi.GetTransform();
                            if (fiTransform != null)
                            {
                                var fiPoint = (fi.Location as LocationPoint).Point;
                                // The line runs along the instance's local Z axis, so a vertical
                                // element yields a vertical line.
                                var pt = (fiTransform.BasisZ * 3) + fiPoint;
                                retvalue = LineUtils.NewLineBound(fiPoint, pt);
                            }
                        }
                    }
                }
            }
            catch
            { }

            return retvalue;
        }

        /// <summary>
        /// Cleans cut.Elements in two passes. The first removes repeated pairs with the same
        /// Main.Id and Linked.Id and keeps the first one. The second runs only when allDocuments is
        /// not null and removes pairs whose host is a structural foundation that is not a Floor.
        /// notSupportedHostElements is only ever set to true here, never reset.
        /// </summary>
        public static void CleanCutElementsFromDublicatesAndNotSupportedElements(CORvtCut cut, List<Document> allDocuments,
            ref bool notSupportedHostElements)
        {
            // Maps each Main.Id to the Linked.Ids already seen with it. Example: pairs (10,20),
            // (10,21), (10,20) give 10→[20,21], and the third pair is a duplicate.
            var hostIdLinkedIdDictionary = new Dictionary<int, List<int>>();
            var dublicates = new List<PelreLiaElementPair>();

            foreach (PelreLiaElementPair elemPair in cut.Elements)
            {
                if (!hostIdLinkedIdDictionary.ContainsKey(elemPair.Main.Id))
                {
                    hostIdLinkedIdDictionary.Add(elemPair.Main.Id, new List<int>() { elemPair.Linked.Id });
                }
                else
                {
                    var isNotDublicate = true;
                    foreach (var linkedId in hostIdLinkedIdDictionary[elemPair.Main.Id])
                    {
                        if (linkedId == elemPair.Linked.Id)
                        {
                            dublicates.Add(elemPair);
                            isNotDublicate = false;
                            break;
                        }
                    }
                    if (isNotDublicate)
                    {
                        hostIdLinkedIdDictionary[elemPair.Main.Id].Add(elemPair.Linked.Id);
                    }
                }
            }

            // Removal happens after the scan because removing from cut.Elements while enumerating
            // it would make the foreach throw.
            foreach (var item in dublicates)
            {
                try
                {
                    cut.Elements.Remove(item);
                }
                catch { }
            }

            // The list is reused to collect pairs with unsupported hosts for the second pass.
            dublicates = new List<PelreLiaElementPair>();

            if(allDocuments != null)
            {
                foreach(var elem in cut.Elements)
                {
                    var host = CommonCutOpening.GetHost(elem, allDocuments);
                    try
                    {
                        // Among the categories listed, only a structural foundation that is not a
                        // Floor is marked. Floors, roofs, ceilings, walls and foundations that are
                        // Floor instances stay in the list.
                        if(host != null && (host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors
                            || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation
                            || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs
                            || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings
                            || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls))
                        {
                            if(host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation && !(host is Floor))
                            {
                                dublicates.Add(elem);
                            }
                        }
                    }
                    catch
                    { }
                }
            }
            
            // The flag is set only when this second pass would empty a non-empty list, meaning
            // every remaining element had an unsupported host. The check runs before the removal.
            if(dublicates.Count != 0 && cut.Elements.Count != 0 && dublicates.Count == cut.Elements.Count)
            {
                notSupportedHostElements = true;
            }

            foreach(var item in dublicates)
            {
                try
                {
                    cut.Elements.Remove(item);
                }
                catch
                { }
            }
        }

        /// <summary>
        /// Dispatches on host type. Walls use their exterior and interior side faces, while
        /// ceilings and floors use their top and bottom faces. A non-HostObject or any other host
        /// type leaves lFace and l unchanged.
        /// </summary>
        public static void FindOpeningInsertionData(Element oHostElement, ref List<Face> lFace, Line oLine, ref List<XYZ> l)
        {
            var ho = oHostElement as HostObject;
            if(ho != null)
            {
                if (oHostElement is Wall)
                {
                    FindOpeningInsertionDataForWall(oHostElement, ref lFace, oLine, ref l, ho);
                }
                else if (oHostElement is CeilingAndFloor || oHostElement is Floor)
                {
                    FindOpeningInsertionDataForCeilingOrFloor(oHostElement, ref lFace, oLine, ref l, ho);
                }
            }
        }

        /// <summary>
        /// On success, l and lFace are replaced by new two-item lists ordered top then bottom. If
        /// either side has no hit, both ref lists keep their incoming values.
        /// </summary>
        private static void FindOpeningInsertionDataForCeilingOrFloor(Element oHostElement, ref List<Face> lFace, Line oLine, ref List<XYZ> l, HostObject ho)
        {
            var upperSideFaces = FloorUtils.GetPlanarFaces(ho, FloorUtils.LayerType.Top);
            var bottomSideFaces = FloorUtils.GetPlanarFaces(ho, FloorUtils.LayerType.Bottom);

            PlanarFace upperPlanarFace = null;
            PlanarFace bottomPlanarFace = null;
            XYZ upperIntersection = null;
            XYZ bottomIntersection = null;

            if (upperSideFaces != null && upperSideFaces.Count > 0)
            {
                GetPlanarFaceIfLineIntersectsItsPlane(oHostElement.Document, oLine, upperSideFaces, ref upperPlanarFace, ref upperIntersection);
            }

            if (bottomSideFaces != null && bottomSideFaces.Count > 0)
            {
                GetPlanarFaceIfLineIntersectsItsPlane(oHostElement.Document, oLine, bottomSideFaces, ref bottomPlanarFace, ref bottomIntersection);
            }

            if (upperPlanarFace != null && bottomPlanarFace != null)
            {
                l = new List<XYZ>();
                l.Add(upperIntersection);
                l.Add(bottomIntersection);

                lFace = new List<Face>();
                lFace.Add(upperPlanarFace);
                lFace.Add(bottomPlanarFace);

                // The face list the caller sees is the one returned by GetFacesWithReferences, not
                // the raw planar faces.
                lFace = NewWallInformation.GetFacesWithReferences(oHostElement, lFace);
            }
        }

        /// <summary>
        /// Same scheme as the floor case, with exterior faces in the upper role and interior faces
        /// in the lower role. The output order is reversed: interior first, then exterior, for both
        /// points and faces.
        /// </summary>
        private static void FindOpeningInsertionDataForWall(Element oHostElement, ref List<Face> lFace, Line oLine, ref List<XYZ> l, HostObject ho)
        {
            var upperSideFaces = WallUtilities.GetWallSidePlanarFaces(ho, ShellLayerType.Exterior);
            var bottomSideFaces = WallUtilities.GetWallSidePlanarFaces(ho, ShellLayerType.Interior);

            PlanarFace upperPlanarFace = null;
            PlanarFace bottomPlanarFace = null;
            XYZ upperIntersection = null;
            XYZ bottomIntersection = null;

            if (upperSideFaces != null && upperSideFaces.Count > 0)
            {
                GetPlanarFaceIfLineIntersectsItsPlane(oHostElement.Document, oLine, upperSideFaces, ref upperPlanarFace, ref upperIntersection);
            }

            if (bottomSideFaces != null && bottomSideFaces.Count > 0)
            {
                GetPlanarFaceIfLineIntersectsItsPlane(oHostElement.Document, oLine, bottomSideFaces, ref bottomPlanarFace, ref bottomIntersection);
            }

            if (upperPlanarFace != null && bottomPlanarFace != null)
            {
                l = new List<XYZ>();
                l.Add(bottomIntersection);
                l.Add(upperIntersection);

                lFace = new List<Face>();
                lFace.Add(bottomPlanarFace);
                lFace.Add(upperPlanarFace);

                lFace = NewWallInformation.GetFacesWithReferences(oHostElement, lFace);
            }
        }

        /// <summary>
        /// Takes the first face in list order whose plane the line meets and stops there. The test
        /// uses the plane through the face's origin along its normal, not the face's bounded area,
        /// so which face wins depends on list order.
        /// </summary>
        private static void GetPlanarFaceIfLineIntersectsItsPlane(Document doc, Line oLine, List<PlanarFace> sideFaces, ref PlanarFace face, ref XYZ intersection)
        {
            try
            {
                foreach (var seFace in sideFaces)
                {
                    GetPlanarFaceIfLineIntersectsItsPlane(doc, oLine, ref face, ref intersection, seFace);
                    if (face != null)
                        break;
                }
            }
            catch
            { }
        }

        /// <summary>
        /// intersection is overwritten on every call, so a miss writes null. face is written only
        /// on a hit. After a loop with no hit, face is still null and intersection is null.
        /// </summary>
        private static void GetPlanarFaceIfLineIntersectsItsPlane(Document doc, Line oLine, ref PlanarFace face, ref XYZ intersection, PlanarFace planarFace)
        {
            // The plane is rebuilt from the face's normal and origin so the line can be tested
            // against it with LinePlaneIntersection.
            var plan = PlaneUtils.NewPlane(doc.Application.Create, planarFace.Normal, planarFace.Origin);
            intersection = IntersectionUtils.LinePlaneIntersection(plan, oLine);
            if (intersection == null)
            {
                plan = null;
                return;
            }
            else
            {
                face = planarFace;
            }
        }

        /// <summary>
        /// Passes the width vector of mepWH to the vector overload as its heightVector argument.
        /// Returns 0 if reading the vector throws.
        /// </summary>
        public static double GetFamilyRotateAngle(MepCurveWHVectors mepWH, FamilyInstance oFamilyInstance)
        {
            try
            {
                return GetFamilyRotateAngle(mepWH.WidthVector, oFamilyInstance);
            }
            catch { }
            return 0;
        }

        /// <summary>
        /// Works in the XY plane by setting Z to 0 on both vectors. AngleTo gives values in [0, π].
        /// Example: hand angle π/3 with facing angle 2π/3 stays π/3. Hand angle 2π/3 with facing
        /// angle π/6 becomes 2π−2π/3 = 4π/3, then 4π/3−π = π/3. Returns whatever value was reached
        /// if something throws.
        /// </summary>
        public static double GetFamilyRotateAngle(XYZ heightVector, FamilyInstance oFamilyInstance)
        {
            double fasadeAngle = 0;
            try
            {
                fasadeAngle = oFamilyInstance.HandOrientation.GetXYZWithZ(0).AngleTo(heightVector.GetXYZWithZ(0));

                var facingAngle = oFamilyInstance.FacingOrientation.GetXYZWithZ(0).AngleTo(heightVector.GetXYZWithZ(0));
                // When the facing direction is within 90° of the vector, the hand angle is
                // mirrored to the other turning direction.
                if (facingAngle <= Math.PI / 2)
                {
                    fasadeAngle = 2 * Math.PI - fasadeAngle;
                }

                // Folds angles above π/2 back by π: -(π − a) equals a − π. Example: 11π/6 becomes
                // 5π/6.
                if (fasadeAngle > Math.PI / 2)
                {
                    fasadeAngle = -(Math.PI - fasadeAngle);
                }

                // Results equal to π or 2π within tolerance mean no turn is needed. Example: hand
                // angle 0 with facing angle π/2 gives 2π, then π, then 0.
                if (DoubleUtilities.IsDoublesEqual(2 * Math.PI, fasadeAngle) || DoubleUtilities.IsDoublesEqual(Math.PI, fasadeAngle))
                {
                    fasadeAngle = 0;
                }

            }
            catch { }

            return fasadeAngle;
        }

        /// <summary>
        /// Picks the higher of the first two points, and the first point on equal Z. The face is
        /// lFace[1] only when the second point is strictly higher and a second face exists. There
        /// is no catch, so fewer than two points or an empty lFace throws to the caller.
        /// </summary>
        public static Face GetPointAndFaceForRoofFloor(List<Face> lFace, List<XYZ> l, ref XYZ pTmp)
        {
            var horizontalFace = lFace[0];

            if (l[0].Z >= l[1].Z)
            {
                pTmp = l[0];
            }
            else
            {
                pTmp = l[1];
                if (lFace.Count > 1)
                {
                    horizontalFace = lFace[1];
                }
            }
            return horizontalFace;
        }

        /// <summary>
        /// Writes opening sizes according to the form being inserted (CurrentElementForm), which
        /// may differ from the element's own form (ElementForm). Sizes grow with the slope terms
        /// delta/thickness. A zero thickness gives infinity or NaN from double division rather than
        /// an exception. Parameters are written only when found with double storage, except depth.
        /// </summary>
        public static void SetOpeningDimmensionsAndParametersPro(PelreLiaCutElement Main, FamilyInstance oFamilyInstance,
            double _object_width, double _object_height, double _horizontal_delta, double _vertical_d, double _wallThickness)
        {
            try
            {
                switch (Main.CurrentElementForm)
                {
                    case CORvtCutElementForm.Rectangle:
                        {
                            if (Main.ElementForm == CORvtCutElementForm.Cylinder)
                            {
                                // An element that is round but gets a rectangular opening becomes
                                // a square based on its height.
                                _object_width = _object_height;
                            }
                            // Example: width 1, horizontal delta 0.5, thickness 1 gives horD 0.5
                            // and w_w = √1.25 ≈ 1.118, so b = 2·1.118 + 0.5 ≈ 2.736.
                            var horD = (_object_width * _horizontal_delta) / _wallThickness;
                            var w_w = Math.Sqrt(Math.Pow(_object_width, 2) + Math.Pow(horD, 2));
                            double w_h = w_w;
                            var vertD = (_object_height * _vertical_d) / _wallThickness;
                            // Vertical deltas of 0.01 or less are ignored in the slope term, so h
                            // becomes 2·height + delta. The horizontal side has no such threshold.
                            if (_vertical_d > 0.01)
                            {
                                w_h = Math.Sqrt(Math.Pow(_object_height, 2) + Math.Pow(vertD, 2));
                            }
                            else
                            {
                                w_h = _object_height;
                            }

                            var cutOffset = oFamilyInstance.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_CutOffset);

                            if (cutOffset != null && cutOffset.StorageType == StorageType.Double)
                            {
                                cutOffset.Set(Main.Offset);
                            }

                            var d_x = oFamilyInstance.GetParameter(GlobalParametersOpenings.b_ParameterName);
                            if (d_x != null && d_x.StorageType == StorageType.Double)
                            {
                                var b = 0.0d;

                                b = w_w * 2 + _horizontal_delta;
                                d_x.Set(b);
                                // InsertedDimentions is created on first use. Dim2 records the
                                // width written to b, and Dim1 records the height written to h.
                                if (Main.InsertedDimentions == null) Main.InsertedDimentions = new PelreLiaOpeningDimentions();
                                Main.InsertedDimentions.Dim2 = b;
                            }

                            var d_y = oFamilyInstance.GetParameter(GlobalParametersOpenings.h_ParameterName);
                            if (d_y != null)
                            {
                                var h = 0.0d;
                                if (d_y.StorageType == StorageType.Double)
                                {
                                    h = w_h * 2 + _vertical_d;
                                    d_y.Set(h);
                                    if (Main.InsertedDimentions == null) Main.InsertedDimentions = new PelreLiaOpeningDimentions();
                                    Main.InsertedDimentions.Dim1 = h;
                                }
                            }

                            // Depth is set to the wall thickness whenever the parameter exists,
                            // without checking its storage type.
                            var d_depth = oFamilyInstance.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_Depth);
                            if (d_depth != null)
                            {
                                d_depth.Set(_wallThickness);
                            }
                            else
                            {

                            }
                        }
                        break;
                    // For round openings only the diameter parameter, cut offset and depth are
                    // written. The width and height come from GetWHRecalculated, using the same
                    // formula as the rectangle branch.
                    case CORvtCutElementForm.Cylinder:
                        {
                            var cutOffset = oFamilyInstance.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_CutOffset);
                            if (cutOffset != null && cutOffset.StorageType == StorageType.Double)
                            {
                                cutOffset.Set(Main.Offset);
                            }

                            var d_d1 = oFamilyInstance.GetParameter(GlobalParametersOpenings.D_ParameterName);
                            if (d_d1 != null && d_d1.StorageType == StorageType.Double)
                            {
                                var width = 0.0d;
                                var height = 0.0d;


                                GetWHRecalculated(_object_width, _object_height, _horizontal_delta, _vertical_d,
                                    _wallThickness, out width, out height);

                                double d_1 = 0;

                                // A rectangular element gets the diagonal of its rectangle
                                // enlarged by the offset on each side, minus twice the offset.
                                // Example: width 3, height 4, offset 0.5 gives √(4²+5²) ≈ 6.403,
                                // minus 1 ≈ 5.403.
                                if (Main.ElementForm == CORvtCutElementForm.Rectangle)
                                {
                                    d_1 = Math.Sqrt(Math.Pow(width + (Main.Offset * 2), 2) + Math.Pow(height + (Main.Offset * 2), 2));
                                    d_1 = d_1 - 2 * Main.Offset;
                                    
                                    d_d1.Set(d_1);
                                    if (Main.InsertedDimentions == null) Main.InsertedDimentions = new PelreLiaOpeningDimentions();
                                    Main.InsertedDimentions.Dim1 = d_1;
                                }
                                else
                                {
                                    d_1 = Main.Dimentions.Dim1;
                                    // A round element gets the larger of the recalculated width
                                    // and height as its diameter.
                                    d_1 = Math.Max(width, height);
                                    d_d1.Set(d_1);
                                    if (Main.InsertedDimentions == null) Main.InsertedDimentions = new PelreLiaOpeningDimentions();
                                    Main.InsertedDimentions.Dim1 = d_1;
                                }


                            }

                            var d_depth = oFamilyInstance.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_Depth);
                            if (d_depth != null)
                            {
                                d_depth.Set(_wallThickness);
                            }
                        }
                        break;
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Pure calculation used by the cylinder branch: width = 2·√(w² + (w·hd/t)²) + hd, and
        /// height works the same way unless the vertical delta is 0.01 or less. Example: zero
        /// horizontal delta gives width = 2w. Height 2 with vertical delta 0.005 gives 2·2 + 0.005
        /// = 4.005.
        /// </summary>
        public static void GetWHRecalculated(double _object_width, double _object_height, double _horizontal_delta, double _vertical_d, double _wallThickness, out double width, out double height)
        {
            var horD = (_object_width * _horizontal_delta) / _wallThickness;
            var w_w = Math.Sqrt(Math.Pow(_object_width, 2) + Math.Pow(horD, 2));
            double w_h = w_w;
            var vertD = (_object_height * _vertical_d) / _wallThickness;
            if (_vertical_d > 0.01)
            {
                w_h = Math.Sqrt(Math.Pow(_object_height, 2) + Math.Pow(vertD, 2));
            }
            else
            {
                w_h = _object_height;
            }

            width = w_w * 2 + _horizontal_delta;
            height = w_h * 2 + _vertical_d;
        }

        /// <summary>
        /// A minimum of zero, within tolerance, switches that check off. Rectangles compare Dim2
        /// with MinWidth and Dim1 with MinHeight. Every other form compares Dim1 with MinDiameter.
        /// Any exception, such as null Dimentions, ends in true.
        /// </summary>
        internal static bool IsDimensionsValid(PelreLiaElementPair oElementPair, double MinWidth, double MinHeight, double MinDiameter)
        {
            try
            {
                if(oElementPair.Main.ElementForm == CORvtCutElementForm.Rectangle)
                {
                    if(!DoubleUtilities.IsDoublesEqual(MinWidth, 0) && oElementPair.Main.Dimentions.Dim2 < MinWidth)
                        return false;
                    if(!DoubleUtilities.IsDoublesEqual(MinHeight, 0) && oElementPair.Main.Dimentions.Dim1 < MinHeight)
                        return false;
                }
                else
                {
                    if(!DoubleUtilities.IsDoublesEqual(MinDiameter, 0) && oElementPair.Main.Dimentions.Dim1 < MinDiameter)
                        return false;
                }
            }
            catch
            { }
            return true;
        }
    }
}
