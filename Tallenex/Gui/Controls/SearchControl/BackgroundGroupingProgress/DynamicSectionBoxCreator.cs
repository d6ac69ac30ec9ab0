namespace Tallenex.Gui.Controls.SearchControl.BackgroundGroupingProgress
{
    /// <summary>Named by UcBidData's field _dynamicSectionBoxCreator; the code calls no member of it.</summary>
    public class DynamicSectionBoxCreator
    {
    }
}
