using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Places one family instance at a grid cell (1-based xIndex, yIndex), hosted as its family requires.
    /// The hosted variants add what they placed to inserted when addToList is true; the host is looked
    /// for in hostDocument around hostSearchPoint.
    /// </summary>
    public interface IElementInsertion
    {
        /// <summary>The wall wall-hosted instances go on.</summary>
        Element Host { get; }

        /// <summary>Whether the instances are placed on the wall Host rather than on floors, ceilings or faces.</summary>
        bool WallBased { get; }

        InsertedElement AddNoneSingle(Document document, XYZ point, FamilySymbol symbol, int xIndex, int yIndex, Level level);

        /// <param name="spaceMidPoint">The middle of the room or space, on the side of the wall the instance faces.</param>
        /// <param name="hostTransform">From the wall's (linked) document to document; null for the same document.</param>
        void AddWallSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Wall wall, XYZ spaceMidPoint, Level level, Transform hostTransform);

        void AddFloorSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline);

        void AddCeilingSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline);

        void AddRoofSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, Outline searchOutline);

        /// <param name="hosts">The elements whose faces may host the instance.</param>
        void AddFaceSingle(Document document, FamilySymbol symbol, List<InsertedElement> inserted, bool addToList, Document hostDocument,
            XYZ point, XYZ hostSearchPoint, int xIndex, int yIndex, Level level, FilteredElementCollector hosts);
    }
}
