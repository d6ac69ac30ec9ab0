/*
 * Selection enums for cut-opening settings: calculation system, calculation type, element category
 * and opening shape. Every member carries a Localized attribute that pairs a key string with a
 * caption, and every value is given explicitly, so reordering members does not change their
 * numbers.
 */
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm;

namespace ZenneNia.Extentions.CutOpening
{
    /// <summary>
    /// CalculationSystem, CalculationType and OpeningShape start at 1, so default(T), which is 0,
    /// matches none of their members.
    /// </summary>
    public enum CalculationSystem
    {
        [Localized("globalCaptionCalculationSystemShared", "Shared")]
        Shared = 1,

        [Localized("globalCaptionCalculationSystemProject", "Project")]
        Project = 2,

        [Localized("globalCaptionCalculationSystemLevel", "Level")]
        Level = 3
    }

    public enum CalculationType
    {
        [Localized("globalCaptionCalculationTypeBottom", "Bottom")]
        Bottom = 1,

        [Localized("globalCaptionCalculationTypeCenter", "Center")]
        Center = 2,

        [Localized("globalCaptionCalculationTypeTop", "Top")]
        Top = 3
    }

    /// <summary>
    /// Of these enums only ElementCategory has a 0 member, None, so an unset value of this type
    /// reads as None.
    /// </summary>
    public enum ElementCategory
    {
        [Localized("globalCaptptionNone", "None")]
        None = 0,

        [Localized("globalCaptionRectangularDuct", "Rectangular Duct")]
        RectangularDuct = 1,

        [Localized("globalCaptionRoundDuct", "Round Duct")]
        RoundDuct = 2,

        [Localized("globalCaptionPipesFireProtection", "Pipes: Fire Protection")]
        PipesFireProtection = 3,

        [Localized("globalCaptionPipesPlumbing", "Pipes: Plumbing")]
        PipesPlumbing = 4,

        [Localized("globalCaptionPipesSanitary", "Pipes: Sanitary")]
        PipesSanitary = 5,

        [Localized("globalCaptionPipesHeating", "Pipes: Heating")]
        PipesHeating = 6,

        [Localized("globalCaptionCableTrays", "Cable Trays")]
        CableTrays = 7,

        [Localized("globalCaptionConduits", "Conduits")]
        Conduits = 8,

        [Localized("globalCaptionIFCElement", "IFC Element")]
        IfcElement = 9
    }

    /// <summary>
    /// These numbers run opposite to Shape, where Rectangular is 1 and Round is 2; converting
    /// between the two enums by integer cast would swap round and rectangular.
    /// </summary>
    public enum OpeningShape
    {
        [Localized("globalCaptionRound", "Round")]
        Round = 1,

        [Localized("globalCaptionRectangle", "Rectangle")]
        Rectangle = 2
    }
}
