/*
 * Infers the cross-section shape, size and a pair of location points for an inserted element or
 * family symbol from the faces of its geometry. The public entry points count the faces and pick a
 * routine. With four faces, GetShape_Round_Revit runs when two faces are cylindrical and
 * GetShape_Rectangular runs when all four are planar. Six faces go to GetShape_Rectangular, and
 * any other count goes to GetShape_Round. Each routine turns edges into point pairs, picks an axis
 * edge, sorts edge endpoints onto two planes at that edge's ends, and reads location and
 * dimensions from them. CorrectThickness can then remove insulation and round the result, and
 * ContainsMepCurve reuses the location to find a matching MEP curve.
 */
using Tallenex.Mui;
using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.Fabrication;
using ZenneNia.UnitUtilities;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using TelveTor.MepUtils;
using TelveTor.Utilities;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenneNia.Extentions.IFC
{
    /// <summary>
    /// A stateless helper. Every member is static and no fields are shared, so callers need no
    /// particular call order.
    /// </summary>
    public class IfcGeometry
    {

        #region method
        /// <summary>
        /// Returns null in these cases: the element is not a FamilyInstance, its category id
        /// differs from category, no shape routine produces a result, or any step throws. Failures
        /// are logged through DebugUtils. With recalculateThickness set, the result goes through
        /// CorrectThickness before it is returned.
        /// </summary>
        public static InsertElementData GetInsertElementData(Element element, BuiltInCategory category,bool recalculateThickness=false)
        {
            try
            {
                // The category test compares raw integer ids, so category must equal the element's
                // own category id exactly. A null Category throws here and ends in the catch
                // block.
                if (element is FamilyInstance
                   && (int)element.Category.Id.IntegerValue == (int)category)
                {
                    FamilyInstance familyInstance = (FamilyInstance)element;
                    InsertElementData insertElementData = null;

                    // The face count alone selects the shape routine; the four-face case is split
                    // further by face type.
                    List<Face> faces = FaceUtils.GetFacesAll(familyInstance);

                    // Both type checks run for four faces. Four faces cannot be two cylindrical
                    // and four planar at once, so at most one assignment happens. If neither
                    // matches, insertElementData stays null.
                    if (faces.Count == 4)
                    {
                        // The anonymous pairs only act as a type filter; ELh2 ends up holding the
                        // original Face objects that are CylindricalFace.
                        var ELh1 = from Face fe in faces
                                   select new { item = fe, pf = fe as CylindricalFace };
                        var ELh = ELh1.Where(a => a.pf != null);
                        var ELh2 = from a in ELh
                                   select a.item;

                        // Two cylindrical faces send the solid to the reader that takes its axis
                        // from the straight edges of those faces.
                        if (ELh2.Count() == 2)
                        {
                            insertElementData = GetShape_Round_Revit(familyInstance
                                , faces);
                        }

                        var El1 = from Face fe in faces
                                  select new { item = fe, pf = fe as PlanarFace };

                        var El = El1.Where(a => a.pf != null);
                        var El2 = from a in El
                                  select a.item;
                        // All four faces are planar, so the rectangular reader runs; inside it,
                        // GetEadgeVector takes its four-face branch to find the axis.
                        if (El2.Count() == 4)
                        {
                            insertElementData = GetShape_Rectangular(familyInstance
                                                    , faces);
                        }
                    }
                    else if (faces.Count == 6)
                    {
                        // Six faces go to the rectangular reader; there, GetEadgeVector probes
                        // neighbouring elements to choose the axis direction.
                        insertElementData = GetShape_Rectangular(familyInstance
                            , faces);
                    }
                    else
                    {
                        // Any other face count, including fewer than four, is read as round.
                        // GetShape_Round itself returns null unless its straight edges have
                        // exactly two distinct lengths.
                        insertElementData = GetShape_Round(familyInstance
                            , faces);
                    }

                    // The insulation correction and rounding run only on request; ContainsMepCurve
                    // calls without the flag and gets raw dimensions.
                    if (recalculateThickness)
                    {
                        CorrectThickness(ref insertElementData,element.Document);
                    }

                    return insertElementData;
                }
            }
            catch(Exception ex)
            {
                // Any exception, including one from a null result reaching CorrectThickness, is
                // logged here, and the method then returns null.
                DebugUtils.WriteLine(" aaaa  ",ex);
            }
            return null;
        }

        /// <summary>
        /// Uses the same face-count dispatch as GetInsertElementData, but on a FamilySymbol, with
        /// no category filter and no thickness correction. Only the Shape of the result is
        /// returned. Shape.None comes back for a null symbol, an empty or null face list, no
        /// matching routine, or any exception; exceptions here are swallowed without logging.
        /// </summary>
        public static Shape GetShapeForFamilySymbol(FamilySymbol familySymbol)
        {
            if (familySymbol != null)
            {

                try
                {
                    List<Face> faces = FaceUtils.GetFacesAll(familySymbol);

                    if (faces != null)
                    {
                        if (faces.Count > 0)
                        {
                            InsertElementData insertElementData = null;

                            if (faces.Count == 4)
                            {
                                var ELh1 = from Face fe in faces
                                           select new { item = fe, pf = fe as CylindricalFace };
                                var ELh = ELh1.Where(a => a.pf != null);
                                var ELh2 = from a in ELh
                                           select a.item;

                                if (ELh2.Count() == 2)
                                {
                                    insertElementData = GetShape_Round_Revit(familySymbol, faces);
                                }

                                var El1 = from Face fe in faces
                                          select new { item = fe, pf = fe as PlanarFace };

                                var El = El1.Where(a => a.pf != null);
                                var El2 = from a in El
                                          select a.item;
                                if (El2.Count() == 4)
                                {
                                    insertElementData = GetShape_Rectangular(familySymbol, faces);
                                }
                            }
                            else if (faces.Count == 6)
                            {
                                insertElementData = GetShape_Rectangular(familySymbol, faces);
                            }
                            else
                            {
                                insertElementData = GetShape_Round(familySymbol, faces);
                            }

                            // A routine that recognises nothing leaves insertElementData null, and
                            // the method then falls through to Shape.None.
                            if (insertElementData != null)
                            {
                                return insertElementData.Shape;
                            }
                        }
                    }
                }
                catch
                {
                    
                }


            }
            return Shape.None;
        }

        /// <summary>
        /// Maps the shape enum onto Revit's connector profile type. Undefined and any value without
        /// its own case, such as Shape.None, give Invalid.
        /// </summary>
        public static ConnectorProfileType GetConnectorProfileTypeByIFCShape(Shape shape)
        {
            switch (shape)
            {
                case Shape.Undefined:
                    {
                        return ConnectorProfileType.Invalid;
                    }
                case Shape.Rectangular:
                    {
                        return ConnectorProfileType.Rectangular;
                    }
                case Shape.Round:
                    {
                        return ConnectorProfileType.Round;
                    }
                case Shape.Oval:
                    {
                        return ConnectorProfileType.Oval;
                    }
                default:
                    {
                        return ConnectorProfileType.Invalid;
                    }
            }
        }

        #region algorithm1 
        /// <summary>
        /// Changes the result in place. The insulation thickness read from ConstantsIfc is doubled
        /// to cover both sides of the section, subtracted from both dimensions, and the dimensions
        /// are then rounded to display units. Example: Dimention0 of 0.5 with an insulation value
        /// of 0.05 gives thickness 0.1 and Dimention0 0.4 before rounding.
        /// </summary>
        private static void CorrectThickness(ref InsertElementData result, Document doc)
        {
            double thickness = 0;
            // ConstantsIfc.ParameterSet is shared static state. It is initialised from this
            // document only the first time it is null, and later calls reuse it whatever document
            // they pass.
            if (ConstantsIfc.ParameterSet == null)
            {
                ConstantsIfc.InitDefault(doc);
            }
            // Only pipe and duct categories read a thickness. For any other category, thickness
            // stays 0 and the dimensions are only rounded.
            if (result.Category == BuiltInCategory.OST_PipeCurves)
            {
                thickness=ConstantsIfc.ParameterSet.GetValueDouble1(ConstantsIfc.PipeInsulationThickness_ParameterName,-1) * 2;
            }
            else if (result.Category == BuiltInCategory.OST_DuctCurves)
            {
                // Each duct profile reads its own parameter name; any other shape leaves thickness
                // at 0.
                switch (result.Shape)
                {
                    case Shape.Rectangular:
                        {
                            thickness = ConstantsIfc.ParameterSet.GetValueDouble1(ConstantsIfc.DuctInsulationThicknessRectangular_ParameterName, -1) * 2;
                            break;
                        }
                    case Shape.Round:
                        {
                            thickness = ConstantsIfc.ParameterSet.GetValueDouble1(ConstantsIfc.DuctInsulationThicknessRound_ParameterName, -1) * 2;
                            break;
                        }
                    case Shape.Oval:
                        {
                            thickness = ConstantsIfc.ParameterSet.GetValueDouble1(ConstantsIfc.DuctInsulationThicknessOval_ParameterName, -1) * 2;
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }

            // If GetValueDouble1 returns the -1 fallback passed to it, thickness becomes -2 and
            // fails this test, so both dimensions are left as they were apart from rounding.
            if (thickness >= 0 )
            {
                double d0 = result.Dimention0 - thickness;
                // A dimension is reduced only if more than 0.001 would remain, so a thickness that
                // would bring it to 0.001 or below leaves it unchanged.
                if (d0 > 0.001)
                {
                    result.Dimention0 = d0;
                }

                double d1 = result.Dimention1 - thickness;
                if (d1 > 0.001)
                {
                    result.Dimention1 = d1;
                }                
            }

            // Rounding runs on both dimensions whatever the thickness step did.
            result.Dimention0 = RoundDimention(doc, result.Category, result.Dimention0);
            result.Dimention1 = RoundDimention(doc, result.Category, result.Dimention1);

        }
        /// <summary>
        /// Reads a round profile from straight edges only, since each edge whose tessellation has
        /// exactly two points becomes a PointsPair. It needs exactly two distinct edge lengths and
        /// otherwise returns null. Only Dimention0 is set, as the widest span of the points on one
        /// end plane; Dimention1 is left untouched.
        /// </summary>
        private static InsertElementData GetShape_Round(Element element, List<Face> faces)
        {
            try
            {
                #region

                InsertElementData result = new InsertElementData();

                PlaneData pd = new PlaneData();

                List<PointsPair> ppairs = new List<PointsPair>();

                foreach (Face f in faces)
                {
                    foreach (EdgeArray ea in f.EdgeLoops)
                    {
                        foreach (Edge e in ea)
                        {
                            // Tessellate yields just the two endpoints for a straight edge and
                            // more points for a curved one, so the count test keeps straight
                            // edges.
                            List<XYZ> points = e.Tessellate().ToList();

                            if (points.Count == 2)
                            {
                                ppairs.Add(new PointsPair(points[0],
                                                          points[1]));
                            }
                        }
                    }
                }

                #endregion

                // GetDistance(3) is the full 3D length of a pair, as the inline note on the axis
                // argument shows.
                var dists0 = from PointsPair pp in ppairs
                             select new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) };
                var dists = from a in dists0
                            orderby a.dist descending
                            select a.dist;

                // Gives the distinct lengths, longest first. Distinct keeps first occurrences in
                // order, so the descending sort survives. The comparison is exact, so lengths
                // differing only by floating noise count as separate values.
                List<double> distances = dists.Distinct().ToList();

                // Exactly two distinct lengths are required; any other count skips to the final
                // return null.
                if (distances.Count == 2)
                {
                    var item1 = from PointsPair pp in ppairs
                                let pp_d = new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                where pp_d.dist == distances[0]
                                select pp;

                    // Any edge of the greatest length becomes the axis candidate. The exact match
                    // works because both values come from the same GetDistance(3) call on the same
                    // pairs.
                    PointsPair first = item1.ToList()[0];

                    XYZ vector = (first.Point1 - first.Point0);
                    vector = vector.Normalize();

                    // The axis is re-chosen by majority direction only when the longest length is
                    // less than twice the shorter one. Example: lengths 3 and 2 give 3 - 2 = 1,
                    // which is below 2, so the check runs. Lengths 5 and 2 give 3, which is not
                    // below 2, so the longest edge is kept.
                    if ((distances[0] - distances[1]) < distances[1])
                    {
                        // Tags every edge with whether it is collinear with the current axis
                        // vector, within 0.001.
                        var item = from PointsPair pp in ppairs
                                   let pp_v = new { item = pp, vec = pp.GetVector() }
                                   let h = new { pp_v, b = pp_v.vec.IsCollinearVectors(vector, 0.001) }
                                   select h;

                        // Groups the edges by that true or false tag, so there are at most two
                        // groups, each remembering its first edge.
                        var item0 = from h in item
                                    group h.pp_v.item by h.b into g
                                    select new { g, first = g.FirstOrDefault() };

                        // Orders the groups by size, so the first group is the larger of the
                        // collinear and non-collinear sets.
                        var items = from f in item0
                                    let k = new { f, firstDist = f.first.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                    let l = new { k, c = f.g.Count() }
                                    orderby l.c descending
                                    select new
                                    {
                                        firstDist = l.k.firstDist,
                                        direction = l.k.f.g.Key,
                                        count = l.c,
                                        firstPointsPairs = l.k.f.first
                                    };

                        var i = items.FirstOrDefault();

                        if (i != null)
                        {
                            // The larger group's first edge replaces the axis only when its length
                            // differs from the longest. The edge and its direction are then
                            // rebuilt from it.
                            if (i.firstDist != distances[0])
                            {
                                first = i.firstPointsPairs;

                                vector = (first.Point1 - first.Point0);
                                vector = vector.Normalize();
                            }
                        }
                    }

                    // Builds two planes at the ends of the axis edge, each with the axis as its
                    // normal and the second facing the other way. Edges lying wholly in one plane
                    // belong to that end.
                    Plane plane = new Plane(vector, first.Point0);
                    Plane plane1 = new Plane(vector.Negate(), first.Point1);

                    foreach (PointsPair pp in ppairs)
                    {
                        XYZ p0 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                                        pp.Point0);
                        XYZ p1 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                                        pp.Point1);

                        XYZ p0_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                                          pp.Point0);
                        XYZ p1_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                                          pp.Point1);

                        // An edge goes to group 0 when both of its ends lie within 0.001 of the
                        // first plane, and otherwise to group 1 if they lie in the second. Edges
                        // crossing between the planes fit neither and are ignored.
                        if (pp.Point0.DistanceTo(p0) < 0.001
                            && pp.Point1.DistanceTo(p1) < 0.001)
                        {
                            pd.AddItem(0
                                       , plane
                                       , pp.Point0);
                            pd.AddItem(0
                                       , plane
                                       , pp.Point1);
                        }
                        else if (pp.Point0.DistanceTo(p0_1) < 0.001
                                 && pp.Point1.DistanceTo(p1_1) < 0.001)
                        {
                            pd.AddItem(1
                                       , plane1
                                       , pp.Point0);
                            pd.AddItem(1
                                       , plane1
                                       , pp.Point1);
                        }
                    }

                    // The location pair is made from the first two points that GetMidlePoints
                    // returns for the collected plane groups.
                    List<XYZ> points = pd.GetMidlePoints();

                    // Dimention0 is the largest distance from the first point of the first
                    // PlaneData item to any point of that item. For points spread around a
                    // circular end, this approximates the span across it.
                    XYZ start = pd.Items[0].Points[0];

                    var res = from a in pd.Items[0].Points
                              let d = new { item = a, dist = start.DistanceTo(a) }
                              orderby d.dist descending
                              select d.item;

                    XYZ end = res.First();

                    result.LocationPoints = new PointsPair(points[0], points[1]);
                    result.Dimention0 = start.DistanceTo(end);
                    result.Shape = Shape.Round;
                    // Category is copied from the element; CorrectThickness and RoundDimention
                    // later branch on it.
                    result.Category = (BuiltInCategory)element.Category.Id.IntegerValue;

                    return result;
                }
            }
            catch(Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }

            return null;
        }
        /// <summary>
        /// Round reader for solids with two cylindrical faces. The longest straight edge of those
        /// faces gives the axis, and the curved edges of exactly two planar faces give the end
        /// points. With any other number of planar faces, the new result is returned with none of
        /// its fields set, rather than null.
        /// </summary>
        private static InsertElementData GetShape_Round_Revit(Element element, List<Face> faces)
        {
            try
            {
                #region

                InsertElementData result = new InsertElementData();

                PlaneData pd = new PlaneData();

                // Stays null unless exactly two cylindrical faces are found; both callers check
                // that count before calling.
                PointsPair first= null;


                var fes = from Face fe in faces
                          select new { item = fe, pf = fe as CylindricalFace };
                var ELh = fes.Where(a => a.pf != null);
                var ELh2 = from a in ELh
                           select a.item;

                List<PointsPair> ppairs = new List<PointsPair>();

                if (ELh2.Count() == 2)
                {
                    foreach (Face f in ELh2)
                    {
                        foreach (EdgeArray ea in f.EdgeLoops)
                        {
                            foreach (Edge e in ea)
                            {
                                List<XYZ> points = e.Tessellate().ToList();

                                if (points.Count == 2)
                                {
                                    ppairs.Add(new PointsPair(points[0],
                                                              points[1]));
                                }
                            }
                        }
                    }

                    // Lengths of the straight edges from the cylindrical faces, sorted descending
                    // so that index 0 is the maximum.
                    var dists0 = from PointsPair pp in ppairs
                                 select new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) };
                    var dists1 = from a in dists0
                                 orderby a.dist descending
                                 select a.dist;


                    List<double> distances = dists1.Distinct().ToList();

                    {
                        // Any edge with the maximum length becomes the axis edge.
                        var item1 = from PointsPair pp in ppairs
                                    let pp_d = new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                    where pp_d.dist == distances[0]
                                    select pp;

                        first = item1.ToList()[0];
                    }
                }

                var fes1 = from Face fe in faces
                          select new { item = fe, pf = fe as PlanarFace };
                var ELh1 = fes1.Where(a => a.pf != null);
                var ELh3 = from a in ELh1
                           select a.item;

                // End points are read only when exactly two planar faces exist.
                if (ELh3.Count() == 2)
                {
                    List<PointsPair> ppairs1 = new List<PointsPair>();
                    foreach (Face f in ELh3)
                    {
                        foreach (EdgeArray ea in f.EdgeLoops)
                        {
                            foreach (Edge e in ea)
                            {
                                List<XYZ> edgePoints = e.Tessellate().ToList();

                                // Here curved edges are wanted: an edge with more than two
                                // tessellated points is reduced to its first and last points, and
                                // straight edges are skipped.
                                if (edgePoints.Count > 2)
                                {
                                    ppairs1.Add(new PointsPair(edgePoints[0],
                                                              edgePoints[edgePoints.Count - 1]));
                                }
                            }
                        }
                    }

                    // The axis comes from the longest cylindrical-face edge; if that edge is still
                    // null, this line throws into the catch and null is returned.
                    XYZ vector = (first.Point1 - first.Point0);
                    vector = vector.Normalize();

                    Plane plane = new Plane(vector, first.Point0);
                    Plane plane1 = new Plane(vector.Negate(), first.Point1);

                    foreach (PointsPair pp in ppairs1)
                    {
                        XYZ p0 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                                        pp.Point0);
                        XYZ p1 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                                        pp.Point1);

                        XYZ p0_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                                          pp.Point0);
                        XYZ p1_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                                          pp.Point1);

                        // Sorts the curved-edge pairs onto the two end planes as in
                        // GetShape_Round, with the same 0.001 tolerance.
                        if (pp.Point0.DistanceTo(p0) < 0.001
                            && pp.Point1.DistanceTo(p1) < 0.001)
                        {
                            pd.AddItem(0
                                       , plane
                                       , pp.Point0);
                            pd.AddItem(0
                                       , plane
                                       , pp.Point1);
                        }
                        else if (pp.Point0.DistanceTo(p0_1) < 0.001
                                 && pp.Point1.DistanceTo(p1_1) < 0.001)
                        {
                            pd.AddItem(1
                                       , plane1
                                       , pp.Point0);
                            pd.AddItem(1
                                       , plane1
                                       , pp.Point1);
                        }
                    }

                    List<XYZ> points = pd.GetMidlePoints();

                    // Dimention0 is the widest distance from the first point of the first
                    // PlaneData item to its other points.
                    XYZ start = pd.Items[0].Points[0];

                    var res = from a in pd.Items[0].Points
                              let d = new { item = a, dist = start.DistanceTo(a) }
                              orderby d.dist descending
                              select d.item;

                    XYZ end = res.First();

                    result.LocationPoints = new PointsPair(points[0], points[1]);
                    result.Dimention0 = start.DistanceTo(end);
                    result.Shape = Shape.Round;
                    result.Category = (BuiltInCategory)element.Category.Id.IntegerValue;
                }

                return result;

                #endregion
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }

            return null;
        }
        /// <summary>
        /// Reads a rectangular profile and needs two or three distinct straight-edge lengths,
        /// otherwise returning null. One length is removed as the axis. The next remaining length
        /// gives Dimention0, and a second remaining length gives Dimention1; with none left, the
        /// section is taken as square. Example: lengths 10, 4 and 2 leave 4 and 2 once 10 is
        /// removed. Lengths 10 and 3 leave only 3, so both dimensions come from a 3-long edge.
        /// </summary>
        private static InsertElementData GetShape_Rectangular(Element element, List<Face> faces)
        {
            try
            {
                // Axis direction taken from neighbouring elements or side-face normals; a null
                // value means the longest edge is used as the axis instead.
                XYZ givenVect = GetEadgeVector(element, faces);

                PlaneData pd = new PlaneData();

                InsertElementData result = new InsertElementData();

                #region

                List<PointsPair> ppairs = new List<PointsPair>();
                foreach (Face f in faces)
                {
                    foreach (EdgeArray ea in f.EdgeLoops)
                    {
                        foreach (Edge e in ea)
                        {
                            List<XYZ> points = e.Tessellate().ToList();

                            if (points.Count == 2)
                            {
                                ppairs.Add(new PointsPair(points[0],
                                                          points[1]));
                            }
                        }
                    }
                }

                #endregion

                var dists0 = from PointsPair pp in ppairs
                             select new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) };
                var dists = from a in dists0
                            orderby a.dist descending
                            select a.dist;

                List<double> distances = dists.Distinct().ToList();

                double x = 0;
                double y = 0;
                PointsPair first = null;
                List<PointsPair> final;

                // Exact equality is used for every length lookup below; it holds because distances
                // was built from the same GetDistance(3) values.
                if (distances.Count == 3
                    || distances.Count == 2)
                {
                    var item1 = from PointsPair pp in ppairs
                                let pp_d = new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                where pp_d.dist == distances[0]
                                select pp;

                    List<PointsPair> item = item1.ToList();

                    first = item[0];

                    XYZ vector1 = (first.Point1 - first.Point0);
                    vector1 = vector1.Normalize();

                    // With a given direction, the first edge collinear with it becomes the axis,
                    // and its length, matched within 0.001, is removed from distances. This lets a
                    // shorter edge act as the axis when GetEadgeVector points along it.
                    if (givenVect != null)
                    {
                        vector1 = givenVect;

                        var item_a = from PointsPair pp in ppairs
                                     let pp_v = new { item = pp, vec = pp.GetVector() }
                                     where vector1.IsCollinearVectors(pp_v.vec, 0.001)
                                     select pp_v;

                        var item_b = from a in item_a
                                     let f = new { a, firstDist = a.item.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                     select new
                                     {
                                         firstDist = f.firstDist,
                                         item_a = f.a.item,
                                         vect = f.a.vec
                                     };

                        var item_c = item_b.ToList();

                        first = item_c[0].item_a;

                        vector1 = (first.Point1 - first.Point0);
                        vector1 = vector1.Normalize();

                        double dist = item_c[0].firstDist;

                        // The loop breaks right after Remove because changing a List during
                        // foreach makes the next iteration throw.
                        foreach (double d in distances)
                        {
                            if (Math.Abs(d - dist) < 0.001)
                            {
                                distances.Remove(d);

                                break;
                            }
                        }
                    }
                    else
                    {
                        // With no given direction, the longest length is taken as the axis and
                        // dropped.
                        distances.RemoveAt(0);
                    }

                    Plane plane = new Plane(vector1, first.Point0);
                    Plane plane1 = new Plane(vector1.Negate(), first.Point1);

                    #region

                    // Edges with the first remaining length supply x and are the only edges sorted
                    // onto the end planes; edges of the other section length are not sorted.
                    var final1 = from PointsPair pp in ppairs
                                 let pp_d = new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                 where pp_d.dist == distances[0]
                                 select pp;

                    final = final1.ToList();

                    // GetDistance(-1) is the mode the inline note calls any; x is read from the
                    // first matching edge.
                    x = final[0].GetDistance(-1 /*0-x; 1-y; 2-z; -1 -any*/);

                    foreach (PointsPair v in final)
                    {
                        XYZ p0 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                       v.Point0);
                        XYZ p1 = ProjectionUtils.PointProjectionOnPlane(plane,
                                                       v.Point1);

                        XYZ p0_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                         v.Point0);
                        XYZ p1_1 = ProjectionUtils.PointProjectionOnPlane(plane1,
                                                         v.Point1);

                        if (v.Point0.DistanceTo(p0) < 0.001
                            && v.Point1.DistanceTo(p1) < 0.001)
                        {
                            pd.AddItem(0
                                       , plane
                                       , v.Point0);
                            pd.AddItem(0
                                       , plane
                                       , v.Point1);
                        }
                        else if (v.Point0.DistanceTo(p0_1) < 0.001
                                 && v.Point1.DistanceTo(p1_1) < 0.001)
                        {
                            pd.AddItem(1
                                       , plane1
                                       , v.Point0);
                            pd.AddItem(1
                                       , plane1
                                       , v.Point1);
                        }
                    }

                    #endregion

                    List<XYZ> points = pd.GetMidlePoints();

                    // Two remaining lengths mean a non-square section, so y comes from an edge of
                    // the second length. With one remaining length, y copies x when x exceeds
                    // 0.001.
                    if (distances.Count == 2)
                    {
                        var final4 = from PointsPair pp in ppairs
                                     let pp_d = new { item = pp, dist = pp.GetDistance(3 /*0-x; 1-y; 2-z; 3-all*/) }
                                     where pp_d.dist == distances[1]
                                     select pp;


                        final = final4.ToList();

                        y = final[0].GetDistance(-1 /*0-x; 1-y; 2-z; -1 -any*/);
                    }
                    else if (x > 0.001)
                    {
                        y = x;
                    }
                    else if (y > 0.001)
                    {
                        x = y;
                    }
                    // The location pair is made from the first two points that GetMidlePoints
                    // returns for the sorted x-length edges.
                    result.LocationPoints = new PointsPair(points[0], points[1]);
                    result.Dimention0 = x;
                    result.Dimention1 = y;
                    result.Shape = Shape.Rectangular;
                    result.Category = (BuiltInCategory)element.Category.Id.IntegerValue;

                    return result;

                }
            }
            catch(Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ",ex);
            }

            return null;
        }
        /// <summary>
        /// Returns an axis direction for the rectangular reader, or null. With six faces, it looks
        /// for faces touched by neighbouring elements. With four faces, it crosses two
        /// perpendicular face normals. Any other face count, or any exception, gives null.
        /// </summary>
        private static XYZ GetEadgeVector(Element element, List<Face> faces)
        {
            try
            {
                if (faces.Count == 6)
                {
                    // Candidate neighbours come from CollectorUtils for the element's bounding
                    // box, and every planar face is tested against each one.
                    List<Element> elments = CollectorUtils.GetElementsByBoundingBoxXYZ(element, true);

                    List<PlanarFace> planarVectors = new List<PlanarFace>(0);

                    foreach (Face f in faces)
                    {
                        PlanarFace planarFace = f as PlanarFace;

                        if (planarFace != null)
                        {
                            XYZ vect = planarFace.Normal;
                            XYZ mp = FaceUtils.GetMiddlePointOfFace(f);

                            Line line = LineUtils.NewLineBound(mp, mp + (vect * 1));

                            foreach (Element el in elments)
                            {
                                List<XYZ> intersections = IntersectionUtils.FindIntersectionsMethod(line, el);

                                var item0 = from XYZ a in intersections
                                            let d = new { item = a, dist = mp.DistanceTo(a) }
                                            where d.dist < 0.001
                                            select d.item;


                                // A face touched by several neighbours is added once per
                                // neighbour; the duplicates do not change the collinearity test
                                // below.
                                if (item0.Count() > 0)
                                {
                                    planarVectors.Add(planarFace);
                                }
                            }
                        }
                    }

                    #region calculate

                    // If any touched face's normal is not collinear with the first one, the
                    // direction is ambiguous and null is returned. No touched faces also gives
                    // null.
                    if (planarVectors.Count > 0)
                    {
                        XYZ vect = planarVectors[0].Normal;


                        foreach (PlanarFace p in planarVectors)
                        {
                            if (!vect.IsCollinearVectors(p.Normal, 0.001))
                            {
                                return null;
                            }
                        }

                        return vect;
                    }

                    #endregion

                }
                else if (faces.Count == 4)
                {
                    // Requires the first face to be planar. Non-planar faces get a null normal and
                    // angle 0, and are filtered out below.
                    PlanarFace planarFace = faces[0] as PlanarFace;
                    if (planarFace != null)
                    {
                        XYZ faceVector = planarFace.Normal;

                        var vectors = from Face pp in faces
                                      let pp_v = new { item = pp, pff = pp as PlanarFace }
                                      select pp_v;

                        var normsAngles = from a in vectors
                                          let pp1_v2 = new
                                          {
                                              a,
                                              norm = a.pff == null ? null : a.pff.Normal
                                          }
                                          select pp1_v2;

                        var normsAnglesGrouping = from a in normsAngles
                                                  let d = new
                                                  {
                                                      a,
                                                      angle = a.a.pff == null ? 0 : faceVector.AngleTo(a.a.pff.Normal)
                                                  }
                                                  select d;

                        // Keeps faces whose normal lies within 0.001 radian of a right angle to
                        // the first face's normal.
                        var item = from a in normsAnglesGrouping
                                   where a.a.norm != null
                                         && (Math.Abs(Math.PI / 2 - a.angle) < 0.001)
                                   let pp1_v = new
                                   {
                                       normal = a.a.norm,
                                       face = a.a.a.item
                                   }
                                   select pp1_v;

                        // For two perpendicular side normals, the cross product is perpendicular
                        // to both, giving the direction along the remaining axis. If no face
                        // qualifies, First throws and the catch returns null.
                        return item.First().normal.CrossProduct(faceVector);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ",ex);
            }

            return null;
        }

        /// <summary>
        /// Rounds a length in internal units and converts it back. Metric rounds to whole
        /// millimetres, except duct curves, which use DoubleUtilities.RoundOff with 10. Imperial
        /// rounds to whole inches.
        /// </summary>
        private static double RoundDimention(Document document, BuiltInCategory category, double value)
        {
            double result = 0;

            switch (document.DisplayUnitSystem)
            {
                case DisplayUnit.METRIC:
                    {
                        double mmResult = MyUnit.CovertFromAPI(DisplayUnitType.DUT_MILLIMETERS, value);

                        // Math.Round defaults to banker's rounding, so 152.5 becomes 152 and 153.5
                        // becomes 154.
                        double mmValue = Math.Round(mmResult, 0);

                        if (category == BuiltInCategory.OST_DuctCurves)
                        {
                            mmValue = DoubleUtilities.RoundOff(mmResult,10);
                        }

                        result = MyUnit.CovertToAPI(mmValue, DisplayUnitType.DUT_MILLIMETERS);

                        break;
                    }
                case DisplayUnit.IMPERIAL:
                    {
                        double mmResult = MyUnit.CovertFromAPI(DisplayUnitType.DUT_DECIMAL_INCHES, value);
                        // Despite its name, this value is in inches here.
                        double mmValue = Math.Round(mmResult, 0);

                        result = MyUnit.CovertToAPI(mmValue, DisplayUnitType.DUT_DECIMAL_INCHES);

                        break;
                    }
            }


            return result;
        }

        /// <summary>
        /// Sets heigt when the segment is vertical and width when it is horizontal. A segment that
        /// is neither leaves both ref values unchanged.
        /// </summary>
        private static void GetWidthHeigt(Document document, ref double width, ref double heigt, PointsPair lbp)
        {
            Line line = lbp.ToLine(document);

            TriState isV = LineUtils.IsLineVertical(line);

            // Only TriState.True counts as vertical; False and UseDefault both fall through to the
            // horizontal test.
            if (isV == TriState.True)
            {
                heigt = lbp.GetDistance(-1 /*0-x; 1-y; 2-z; -1 -any*/);
            }
            else
            {
                if (CurveUtils.IsHorizontal(line))
                {
                    width = lbp.GetDistance(-1 /*0-x; 1-y; 2-z; -1 -any*/);
                }
            }
        }

        /// <summary>
        /// Checks whether an MEP curve of category bic has its middle point within 0.001 of the
        /// middle of the element's location pair. The location comes from GetInsertElementData
        /// without thickness correction. A null element, no shape data or any failure gives false.
        /// </summary>
        public static bool ContainsMepCurve(FamilyInstance element, BuiltInCategory bic)
        {
            try
            {
                if (element != null)
                {
                    InsertElementData ied = GetInsertElementData(element, bic);

                    if (ied != null)
                    {
                        XYZ mp0 = PointUtils.GetMiddlePoint(ied.LocationPoints.Point0,
                                                            ied.LocationPoints.Point1);

                        // Only elements that the collector reports at that point are compared, and
                        // only MEPCurve instances of the same category. The first one whose
                        // location-curve middle lies within 0.001 ends the search.
                        FilteredElementCollector col = FilteredElementCollectorUtils.GetFilteredElementCollectorByPointContains(element.Document,
                                                                                                                                mp0);

                        foreach (Element e in col)
                        {
                            if (e is MEPCurve
                                && e.Category.Id.IntegerValue == (int)bic)
                            {
                                Curve c = LocationUtils.GetLocationCurveCurve(e);

                                XYZ mp1 = CurveUtils.GetMiddlePointOfCurve(c);

                                double dist = mp0.DistanceTo(mp1);

                                if (dist < 0.001)
                                {
                                    return true;
                                }
                            }
                        }

                    }
                }
            }
            catch(Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ",ex);
            }

            return false;
        }

        #endregion

        #endregion
    }
}
