namespace TelveTor.Geometry
{
    /// <summary>
    /// Where an element keeps its solids, which decides how its faces are read.
    /// </summary>
    public enum ElementGeometryType
    {
        Undefined = 0,
        /// <summary>Solids in the element's own geometry, in model coordinates (walls, floors, ...).</summary>
        LinesFromElementGeometry = 1,
        /// <summary>A ceiling: read like LinesFromElementGeometry.</summary>
        Ceiling = LinesFromElementGeometry,
        /// <summary>A family instance whose solids are read from its instance geometry in model coordinates.</summary>
        TITLE_TEXT2 = 2,
        /// <summary>A work-plane (face) based family instance: its faces are read in the family's own coordinates.</summary>
        FamilyInstanceFaceBased = 3
    }
}
