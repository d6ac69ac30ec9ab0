/*
 * Creates one family instance per call for a grid position, through the IElementInsertion methods.
 * Each method can add the new instance, with its grid indices, to a list owned by the caller.
 * Floor, ceiling and roof members look up their host in a host document by bounding box around a
 * search point. Wall members go on a side face of the wall, or are hosted on the wall and turned
 * toward the space. Face members go on the nearest horizontal face. When VectorToSpace or TmpFloor
 * are set, they take precedence over the direction and candidate faces derived from each call's
 * own arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Places the members of a virtual grid (air terminals and the like): unhosted on a level, on the
    /// side of the wall Host that faces the space, or on the floor, ceiling, roof or face found at each
    /// point. While a temporary floor is set, face-based members go on its faces instead of the
    /// ceilings', so they keep their height once that floor is deleted.
    /// </summary>
    public class DiffuserInsertManager : IElementInsertion
    {
        /// <summary>The wall wall-based members go on.</summary>
        public Element Host { get; set; }

        public bool WallBased { get; set; }

        /// <summary>The direction from the wall Host into the space; wall-based members face it.</summary>
        public XYZ VectorToSpace { get; set; }

        /// <summary>The temporary floor at the members' elevation, or null.</summary>
        public Floor TmpFloor { get; set; }

        /// <summary>
        /// Unlike the other placements this returns the new member and does not add it to a list; a
        /// null level places it without a level.
        /// </summary>
        public InsertedElement AddNoneSingle(Document document, XYZ point, FamilySymbol symbol, int xIndex, int yIndex, Level level)
        {
            FamilyInstance instance = level != null
                ? document.Create.NewFamilyInstance(point, symbol, level, StructuralType.NonStructural)
                : document.Create.NewFamilyInstance(point, symbol, StructuralType.NonStructural);
            return instance == null ? null : new InsertedElement(instance, point, xIndex, yIndex);
        }

        public void AddWallSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Wall wall, XYZ spaceMidPoint, Level level, Transform hostTransform)
        {
            if (wall == null)
                return;
            // Points and directions in this document are mapped into the wall's coordinates with
            // the inverse of hostTransform; a null transform means the same coordinates.
            Transform toHost = hostTransform == null ? Transform.Identity : hostTransform.Inverse;
            // VectorToSpace takes precedence over the direction from the point to spaceMidPoint. Z
            // is then dropped so only the plan direction counts, e.g. (3,4,2) becomes (3,4,0).
            XYZ toSpace = VectorToSpace ?? (spaceMidPoint == null ? null : spaceMidPoint - point);
            if (toSpace != null)
                toSpace = new XYZ(toSpace.X, toSpace.Y, 0);

            FamilyInstance instance;
            if (HostUtils.GetFamilyHostingBehavior(symbol) == FamilyHostingBehavior.Face)
            {
                // A face-based member goes on the wall's side face whose normal points into the
                // space; if no such face is found, nothing is placed.
                PlanarFace face = GetSideFaceTowards(wall, toSpace == null ? null : toHost.OfVector(toSpace));
                if (face == null)
                    return;
                // The point is projected onto the face in the wall's coordinates and mapped back.
                // If the projection fails, the original point is used.
                IntersectionResult onFace = face.Project(toHost.OfPoint(point));
                XYZ location = onFace == null ? point : toHost.Inverse.OfPoint(onFace.XYZPoint);
                instance = document.Create.NewFamilyInstance(face, location, XYZ.BasisZ, symbol);
            }
            else
            {
                instance = level != null
                    ? document.Create.NewFamilyInstance(point, symbol, wall, level, StructuralType.NonStructural)
                    : document.Create.NewFamilyInstance(point, symbol, wall, StructuralType.NonStructural);
                // A negative dot product means the member faces away from the space. E.g. facing
                // (1,0,0) with toSpace (-2,0,0) gives -2, so it is flipped.
                if (instance != null && toSpace != null && instance.CanFlipFacing && instance.FacingOrientation.DotProduct(toSpace) < 0)
                    instance.flipFacing();
            }
            Add(inserted, addToList, instance, point, xIndex, yIndex);
        }

        public void AddFloorSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline)
        {
            // The host is searched at hostSearchPoint in hostDocument, but the member is placed at
            // point.
            AddOnHost(document, symbol, inserted, addToList, FindHost(hostDocument, BuiltInCategory.OST_Floors, hostSearchPoint, searchOutline),
                point, xIndex, yIndex, level);
        }

        public void AddCeilingSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline)
        {
            AddOnHost(document, symbol, inserted, addToList, FindHost(hostDocument, BuiltInCategory.OST_Ceilings, hostSearchPoint, searchOutline),
                point, xIndex, yIndex, level);
        }

        public void AddRoofSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline)
        {
            AddOnHost(document, symbol, inserted, addToList, FindHost(hostDocument, BuiltInCategory.OST_Roofs, hostSearchPoint, searchOutline),
                point, xIndex, yIndex, level);
        }

        /// <summary>On the horizontal face nearest to point of the temporary floor, else of hosts.</summary>
        public void AddFaceSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, FilteredElementCollector hosts)
        {
            // A temporary floor replaces all other hosts, so only its faces are considered.
            IEnumerable<Element> candidates = TmpFloor != null ? new Element[] { TmpFloor }
                : hosts != null ? hosts.ToElements() : Enumerable.Empty<Element>();
            PlanarFace best = null;
            double bestDistance = double.MaxValue;
            foreach (Element host in candidates)
            {
                foreach (PlanarFace face in FaceUtils.GetFacesAll(host).OfType<PlanarFace>())
                {
                    // Only faces whose normal is within 1e-6 of straight up or down are kept; e.g.
                    // Z 0.9999999 passes, while a slope with Z 0.98 is skipped.
                    if (Math.Abs(face.FaceNormal.Z) < 1 - 1e-6)
                        continue;
                    IntersectionResult onFace = face.Project(point);
                    // The face with the smallest projection distance wins; on a tie the first face
                    // found is kept.
                    if (onFace != null && onFace.Distance < bestDistance)
                    {
                        best = face;
                        bestDistance = onFace.Distance;
                    }
                }
            }
            if (best == null)
                return;
            // The member is placed at the point's projection on the chosen face, with the X axis
            // as its reference direction.
            FamilyInstance instance = document.Create.NewFamilyInstance(best, best.Project(point).XYZPoint, XYZ.BasisX, symbol);
            Add(inserted, addToList, instance, point, xIndex, yIndex);
        }

        private static void AddOnHost(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Element host,
            XYZ point, int xIndex, int yIndex, Level level)
        {
            if (host == null)
                return;
            FamilyInstance instance = level != null
                ? document.Create.NewFamilyInstance(point, symbol, host, level, StructuralType.NonStructural)
                : document.Create.NewFamilyInstance(point, symbol, host, StructuralType.NonStructural);
            Add(inserted, addToList, instance, point, xIndex, yIndex);
        }

        /// <summary>
        /// The recorded point is the requested grid point, not the location the member actually
        /// got.
        /// </summary>
        private static void Add(List<InsertedElement> inserted, bool addToList, FamilyInstance instance, XYZ point, int xIndex, int yIndex)
        {
            if (instance != null && addToList && inserted != null)
                inserted.Add(new InsertedElement(instance, point, xIndex, yIndex));
        }

        /// <summary>
        /// Of the elements of the category (within outline when one is given) whose box holds the
        /// point's plan position, the one vertically nearest to it.
        /// </summary>
        private static Element FindHost(Document document, BuiltInCategory category, XYZ point, Outline outline)
        {
            if (document == null || point == null)
                return null;
            FilteredElementCollector collector = new FilteredElementCollector(document).OfCategory(category).WhereElementIsNotElementType();
            if (outline != null)
                collector = collector.WherePasses(new BoundingBoxIntersectsFilter(outline));
            Element best = null;
            double bestDistance = double.MaxValue;
            foreach (Element element in collector)
            {
                BoundingBoxXYZ box = element.get_BoundingBox(null);
                // Only elements whose bounding box covers the point in plan are candidates.
                if (box == null || point.X < box.Min.X || point.X > box.Max.X || point.Y < box.Min.Y || point.Y > box.Max.Y)
                    continue;
                // The vertical gap is zero inside the box's height range. E.g. a point at Z 10 is
                // 2 from a box spanning 12 to 13 and 2 from one spanning 5 to 8; on a tie the
                // first is kept.
                double distance = point.Z < box.Min.Z ? box.Min.Z - point.Z : point.Z > box.Max.Z ? point.Z - box.Max.Z : 0;
                if (distance < bestDistance)
                {
                    best = element;
                    bestDistance = distance;
                }
            }
            return best;
        }

        /// <summary>The side face of the wall whose normal points along direction (any side face when it is null).</summary>
        private static PlanarFace GetSideFaceTowards(Wall wall, XYZ direction)
        {
            // Interior faces are checked before exterior ones, so with no direction the first
            // interior face is returned.
            foreach (ShellLayerType side in new[] { ShellLayerType.Interior, ShellLayerType.Exterior })
            {
                foreach (Reference reference in HostObjectUtils.GetSideFaces(wall, side))
                {
                    PlanarFace face = wall.GetGeometryObjectFromReference(reference) as PlanarFace;
                    // A positive dot product means the face normal lies within 90 degrees of the
                    // direction.
                    if (face != null && (direction == null || face.FaceNormal.DotProduct(direction) > 0))
                        return face;
                }
            }
            return null;
        }
    }
}
