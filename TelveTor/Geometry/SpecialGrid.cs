using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;

namespace TelveTor.Geometry
{
    /// <summary>
    /// Places family instances on the cells of a grid of points inside a room or space. It stands
    /// in this assembly, not in TelveTor.Geometry's, because it works with the insertion managers
    /// and InsertedElement of TelveTor.ElementUtils.
    /// </summary>
    public static partial class SpecialGrid
    {
        /// <summary>
        /// Places one instance of familySymbol per non-null cell of coords through the insertion
        /// manager, hosted as the family requires; the cell's 1-based indices go with each
        /// instance. Hosted families are looked for one foot below the grid point. level is the
        /// hosts' level; an unhosted instance goes on it, or on the space's level when it is null.
        /// </summary>
        public static List<InsertedElement> PlaceOnCoords(IElementInsertion insertManager, Document document, XYZ[,] coords,
            FamilySymbol familySymbol, SpatialElement spatialElement, Level level)
        {
            var inserted = new List<InsertedElement>();
            Outline outline = null;
            XYZ boxMidPoint = null;
            BoundingBoxXYZ box = spatialElement == null ? null : spatialElement.get_BoundingBox(null);
            if (box != null)
            {
                outline = new Outline(box.Min, box.Max);
                boxMidPoint = (box.Min + box.Max) / 2;
            }
            FamilyHostingBehavior hosting = HostUtils.GetFamilyHostingBehavior(familySymbol);
            for (int x = 0; x < coords.GetLength(0); x++)
            {
                for (int y = 0; y < coords.GetLength(1); y++)
                {
                    XYZ point = coords[x, y];
                    if (point == null)
                        continue;
                    XYZ below = new XYZ(point.X, point.Y, point.Z - 1);
                    var placed = new List<InsertedElement>();
                    switch (hosting)
                    {
                        case FamilyHostingBehavior.None:
                            {
                                Level unhostedLevel = level ?? (spatialElement == null ? null : spatialElement.Level);
                                InsertedElement element = insertManager.AddNoneSingle(document, point, familySymbol, x + 1, y + 1, unhostedLevel);
                                if (element != null)
                                    placed.Add(element);
                                break;
                            }
                        case FamilyHostingBehavior.Wall:
                            if (insertManager.WallBased)
                                insertManager.AddWallSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1,
                                    insertManager.Host as Wall, boxMidPoint, level, null);
                            break;
                        case FamilyHostingBehavior.Floor:
                            insertManager.AddFloorSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1, level, outline);
                            break;
                        case FamilyHostingBehavior.Ceiling:
                            insertManager.AddCeilingSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1, level, outline);
                            break;
                        case FamilyHostingBehavior.Roof:
                            insertManager.AddRoofSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1, level, outline);
                            break;
                        case FamilyHostingBehavior.Face:
                            if (insertManager.WallBased)
                            {
                                insertManager.AddWallSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1,
                                    insertManager.Host as Wall, boxMidPoint, level, null);
                            }
                            else
                            {
                                // Ceilings are looked for from the point up to one foot above the
                                // space (two feet when the space has no box).
                                double searchHeight = outline != null ? outline.MaximumPoint.Z - below.Z + 1 : 2;
                                FilteredElementCollector ceilings = new FilteredElementCollector(document)
                                    .OfCategory(BuiltInCategory.OST_Ceilings).WhereElementIsNotElementType()
                                    .WherePasses(new BoundingBoxContainsPointFilter(below + XYZ.BasisZ * (searchHeight / 2), searchHeight / 2));
                                insertManager.AddFaceSingle(document, familySymbol, placed, true, document, point, below, x + 1, y + 1, level, ceilings);
                            }
                            break;
                    }
                    inserted.AddRange(placed);
                }
            }
            return inserted;
        }

        /// <summary>
        /// The first type of the first loaded family whose name is in familyNames, or null.
        /// </summary>
        public static FamilySymbol GetSpecialGridFamilySymbol(Document document, List<string> familyNames)
        {
            foreach (string name in familyNames)
            {
                FamilySymbol symbol = new FilteredElementCollector(document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>()
                    .FirstOrDefault(s => s.Family != null && s.Family.Name == name);
                if (symbol != null)
                    return symbol;
            }
            return null;
        }
    }
}
