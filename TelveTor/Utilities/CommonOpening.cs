using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.Utilities
{
    /// <summary>
    /// Openings cut into walls for windows and doors: their sizes, the opening family types that
    /// fit them and the walls they may cut. Sizes are in the document's display length units.
    /// </summary>
    public static class CommonOpening
    {
        // Where an element or its type keeps its width and height: instance sizes first.
        private static readonly BuiltInParameter[] WidthParameters =
            { BuiltInParameter.INSTANCE_WIDTH_PARAM, BuiltInParameter.FAMILY_WIDTH_PARAM, BuiltInParameter.GENERIC_WIDTH };
        private static readonly BuiltInParameter[] HeightParameters =
            { BuiltInParameter.INSTANCE_HEIGHT_PARAM, BuiltInParameter.FAMILY_HEIGHT_PARAM, BuiltInParameter.GENERIC_HEIGHT };

        /// <summary>
        /// Reads width and height from the element, then from its type; a size not found leaves
        /// its argument unchanged.
        /// </summary>
        public static void GetDimensions(Element element, ref double width, ref double height, Document document)
        {
            double? w = ReadLength(element, WidthParameters);
            double? h = ReadLength(element, HeightParameters);
            if (w.HasValue)
                width = ToDisplayUnits(document, w.Value);
            if (h.HasValue)
                height = ToDisplayUnits(document, h.Value);
        }

        /// <summary>
        /// True when the family's width and height are type parameters, so each size needs its own
        /// type.
        /// </summary>
        public static bool IsDimensionsTypeParam(FamilySymbol familySymbol)
        {
            return familySymbol != null && FindParameter(familySymbol, WidthParameters) != null
                && FindParameter(familySymbol, HeightParameters) != null;
        }

        public static bool IsDimensionsEqual(FamilySymbol familySymbol, Element element)
        {
            if (familySymbol == null || element == null)
                return false;
            double width = 0, height = 0, symbolWidth = 0, symbolHeight = 0;
            GetDimensions(element, ref width, ref height, element.Document);
            GetDimensions(familySymbol, ref symbolWidth, ref symbolHeight, familySymbol.Document);
            return DoubleUtilities.IsDoublesEqual(width, symbolWidth) && DoubleUtilities.IsDoublesEqual(height, symbolHeight);
        }

        /// <summary>
        /// The family's type with this width and height, or null.
        /// </summary>
        public static FamilySymbol FindFamilySymbolInFamily(Family family, double width, double height, Document document)
        {
            if (family == null)
                return null;
            foreach (ElementId id in family.GetFamilySymbolIds())
            {
                FamilySymbol symbol = document.GetElement(id) as FamilySymbol;
                if (symbol == null)
                    continue;
                double symbolWidth = 0, symbolHeight = 0;
                GetDimensions(symbol, ref symbolWidth, ref symbolHeight, document);
                if (DoubleUtilities.IsDoublesEqual(width, symbolWidth) && DoubleUtilities.IsDoublesEqual(height, symbolHeight))
                    return symbol;
            }
            return null;
        }

        /// <summary>
        /// Makes a type of the family of familySymbol with the given size, named typeName or, when
        /// that is null, "width x height". An existing type of that name is reused. lastSymbol gets
        /// the name, newFamilySymbol the type (null when none could be made).
        /// </summary>
        public static void CreateNewType(Document document, FamilySymbol familySymbol, string typeName, ref string lastSymbol,
            Element element, double width, double height, ref FamilySymbol newFamilySymbol)
        {
            newFamilySymbol = null;
            if (familySymbol == null)
                return;
            string name = typeName ?? string.Format(CultureInfo.InvariantCulture, "{0:0.###} x {1:0.###}", width, height);
            foreach (ElementId id in familySymbol.Family.GetFamilySymbolIds())
            {
                FamilySymbol existing = document.GetElement(id) as FamilySymbol;
                if (existing != null && existing.Name == name)
                {
                    newFamilySymbol = existing;
                    lastSymbol = name;
                    return;
                }
            }
            FamilySymbol created = familySymbol.Duplicate(name) as FamilySymbol;
            if (created == null)
                return;
            Parameter widthParameter = FindParameter(created, WidthParameters);
            Parameter heightParameter = FindParameter(created, HeightParameters);
            if (widthParameter != null && !widthParameter.IsReadOnly)
                widthParameter.Set(ToInternalUnits(document, width));
            if (heightParameter != null && !heightParameter.IsReadOnly)
                heightParameter.Set(ToInternalUnits(document, height));
            newFamilySymbol = created;
            lastSymbol = name;
        }

        /// <summary>
        /// True when one of the openings has the element's width and height.
        /// </summary>
        public static bool CheckIfExistsGoodOpening(Element element, List<Element> openings)
        {
            return openings != null && openings.OfType<FamilyInstance>().Any(o => IsSizeEqual(o, element));
        }

        /// <summary>
        /// True when one of the openings is hosted by the wall and has the element's width and
        /// height.
        /// </summary>
        public static bool CheckIfExistsGoodOpening(Element element, Wall wall, IList<Element> openings)
        {
            if (openings == null || wall == null)
                return false;
            List<Element> hosted = openings.OfType<FamilyInstance>()
                .Where(o => o.Host != null && o.Host.Id.IntegerValue == wall.Id.IntegerValue)
                .Cast<Element>().ToList();
            return CheckIfExistsGoodOpening(element, hosted);
        }

        /// <summary>
        /// A wall that can take an opening: a basic wall on a straight, non-degenerate location
        /// line with a thickness.
        /// </summary>
        public static bool IsWallValid(Wall wall)
        {
            if (wall == null || wall.WallType == null || wall.WallType.Kind != WallKind.Basic)
                return false;
            LocationCurve location = wall.Location as LocationCurve;
            return location != null && location.Curve is Line && location.Curve.Length > 0 && wall.Width > 0;
        }

        /// <summary>
        /// The valid walls other than the one that already hosts the element.
        /// </summary>
        public static List<Wall> GetValidWallsForLocalWindow(List<Wall> walls, Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            int hostId = (instance != null && instance.Host != null) ? instance.Host.Id.IntegerValue : int.MinValue;
            return walls.Where(w => IsWallValid(w) && w.Id.IntegerValue != hostId).ToList();
        }

        /// <summary>
        /// The valid walls that run across the facing direction of a window from a linked model,
        /// the direction taken into this model by the link's transform.
        /// </summary>
        public static List<Wall> GetValidWallsForLinkedWindow(List<Wall> walls, Instance linkInstance, Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            if (instance == null)
                return walls.Where(IsWallValid).ToList();
            XYZ facing = instance.FacingOrientation;
            if (linkInstance != null)
                facing = linkInstance.GetTransform().OfVector(facing);
            return walls.Where(w => IsWallValid(w)
                && Math.Abs(((Line)((LocationCurve)w.Location).Curve).Direction.DotProduct(facing)) < 1e-3).ToList();
        }

        /// <summary>
        /// Turns the opening so that it faces the same way as the wall's exterior.
        /// </summary>
        public static void FlipFacingIfNeeded(FamilyInstance opening, Wall wall)
        {
            if (opening == null || wall == null || !opening.CanFlipFacing)
                return;
            if (opening.FacingOrientation.DotProduct(wall.Orientation) < 0)
                opening.flipFacing();
        }

        /// <summary>
        /// Insulation thickness of a duct or pipe in internal units; 0 when it has none.
        /// </summary>
        public static void GetInsullationThicknessApiUnits(Element element, out double thickness)
        {
            thickness = 0;
            Parameter parameter = element == null ? null : element.get_Parameter(BuiltInParameter.RBS_REFERENCE_INSULATION_THICKNESS);
            if (parameter != null && parameter.StorageType == StorageType.Double)
                thickness = parameter.AsDouble();
        }

        private static bool IsSizeEqual(FamilyInstance opening, Element element)
        {
            double width = 0, height = 0, openingWidth = -1, openingHeight = -1;
            GetDimensions(element, ref width, ref height, element.Document);
            GetDimensions(opening, ref openingWidth, ref openingHeight, opening.Document);
            return DoubleUtilities.IsDoublesEqual(width, openingWidth) && DoubleUtilities.IsDoublesEqual(height, openingHeight);
        }

        private static double? ReadLength(Element element, BuiltInParameter[] parameters)
        {
            Parameter parameter = FindParameter(element, parameters);
            FamilyInstance instance = element as FamilyInstance;
            if (parameter == null && instance != null && instance.Symbol != null)
                parameter = FindParameter(instance.Symbol, parameters);
            return parameter == null ? (double?)null : parameter.AsDouble();
        }

        private static Parameter FindParameter(Element element, BuiltInParameter[] parameters)
        {
            if (element == null)
                return null;
            return parameters.Select(bip => element.get_Parameter(bip))
                .FirstOrDefault(p => p != null && p.StorageType == StorageType.Double && p.HasValue);
        }

        private static double ToDisplayUnits(Document document, double value)
        {
            return UnitUtils.ConvertFromInternalUnits(value, document.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits);
        }

        private static double ToInternalUnits(Document document, double value)
        {
            return UnitUtils.ConvertToInternalUnits(value, document.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits);
        }
    }
}
