/*
 * Records family instances placed in the cells of a grid, together with their column and row
 * indices. It converts lists of these records to ids or instances, and holds the parameter names,
 * text values, grid types and size limit used for such grids.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>A family instance placed at one cell (column XIndex, row YIndex) of a virtual grid.</summary>
    public class InsertedElement
    {
        /// <summary>
        /// May be null; the list helpers below drop records that have no instance.
        /// </summary>
        public FamilyInstance Fi { get; set; }
        public int XIndex { get; set; }
        public int YIndex { get; set; }

        /// <param name="point">The placement point (not kept: the instance knows its location).</param>
        public InsertedElement(FamilyInstance instance, XYZ point, int xIndex, int yIndex)
        {
            Fi = instance;
            XIndex = xIndex;
            YIndex = yIndex;
        }

        /// <summary>
        /// Null records and records without an instance are skipped, so the ids need not line up
        /// with positions in the input list.
        /// </summary>
        public static List<int> ToElementIds(List<InsertedElement> elements)
        {
            return elements.Where(e => e != null && e.Fi != null).Select(e => e.Fi.Id.IntegerValue).ToList();
        }

        public static List<FamilyInstance> ToFamilyInstances(List<InsertedElement> elements)
        {
            return elements.Where(e => e != null && e.Fi != null).Select(e => e.Fi).ToList();
        }
    }

    public static class InsertedElementExtensions
    {
        /// <summary>
        /// Extension form of the static method, so it can be called as list.ToElementIds().
        /// </summary>
        public static List<int> ToElementIds(this List<InsertedElement> elements)
        {
            return InsertedElement.ToElementIds(elements);
        }
    }

    /// <summary>Names and values of the parameters that mark virtual-grid families and their members.</summary>
    public static class GlobalParametersVG
    {
        public const string VirtualGridSubComponentParameter = "VirtualGridSubComponent";
        public const string VirtualGridSubComponentParameterValue = "Diffuser";
        public const string VirtualGridSubComponentParameterValueSprinkler = "Sprinkler";
        public const string VirtualGridClassificationTypeParameter = "VirtualGridClassificationType";
        public const string VirtualGridSubComponentParameterValueSupply = "Supply";
        public const string VirtualGridSubComponentParameterValueReturn = "Return";
        public const string VirtualGridThrowParameter = "VirtualGridThrowParameter";
        public const string VirtualGridThrowParameterDisplayName = "VirtualGridThrowParameterDisplayName";
        public const string VirtualGridCalculatedThrowParameter = "VirtualGridCalculatedThrowParameter";
        public const string VirtualGridCalculatedThrowParameterDisplayName = "VirtualGridCalculatedThrowParameterDisplayName";
        /// <summary>The most cells a grid has in either direction.</summary>
        public const int VirtualGridMaxXYCount = 50;
    }

    /// <summary>
    /// The member names Supply, Return and Sprinkler are the same text as the Supply, Return and
    /// Sprinkler value constants above, so ToString() on a member gives that constant's text.
    /// </summary>
    public enum VirtualGridType
    {
        Supply,
        Return,
        Sprinkler
    }
}
