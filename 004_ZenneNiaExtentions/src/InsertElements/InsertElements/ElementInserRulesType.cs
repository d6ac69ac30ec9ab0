namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    /// <summary>
    /// The placement rules. The rules lists name them En_*; the placement code dispatches on the
    /// older names, which stand for the same rules. The insert controller tests the numbers 14, 15
    /// and 21 (location lines with hanger and intersection parameters), 20 (vertical line with
    /// rotation), 22 and 23 (radiator-like placement by doors).
    /// </summary>
    public enum ElementInserRulesType
    {
        LocationPoint = 0,
        PlintusesOnWallBottom = 1,
        CeilingsElements = 2,
        ElementsNearDoor = 3,
        ElementsOnLine = 4,
        VerticalElements = 5,
        VerticalElementsUpsideDown = 6,
        WallsConnections = 7,
        En_Lintel = 8,
        ElementsUnderWindowPower = 9,
        ElementsInWall = 10,
        ElementsOnLineWithSplit = 11,
        ElementsOnFace = 12,
        ElementsOnLineOffset = 14,
        ElementsOnLineOffsetUpsideDown = 15,
        ElementsOnLineVertical = 20,
        ElementsOnLocationLineVertical = 21,
        ElementsUnderDoor = 22,
        ElementsOverDoor = 23,

        En_LocationPoint = LocationPoint,
        En_LocationPointBottom = VerticalElements,
        En_LocationPointTop = VerticalElementsUpsideDown,
        En_Plinth = PlintusesOnWallBottom,
        En_Ceiling = CeilingsElements,
        En_NearDoor = ElementsNearDoor,
        En_FaceCurveIntersection = ElementsOnLocationLineVertical,
        En_ColumnBeamConnection = WallsConnections,
        En_UnderWindowsPower = ElementsUnderWindowPower,
        En_UnderWindowsPower1 = ElementsUnderDoor,
        En_UnderWindowsPower3 = ElementsOverDoor,
        En_ElementInWalls = ElementsInWall,
        En_QuoinerstoneSplitterCurves = ElementsOnLineWithSplit,
        En_LocationLine = ElementsOnLine,
        En_LocationLineBottomFace = ElementsOnLineOffset,
        En_LocationLineTopFace = ElementsOnLineOffsetUpsideDown,
        En_LocationLineVertical = ElementsOnLineVertical
    }
}
