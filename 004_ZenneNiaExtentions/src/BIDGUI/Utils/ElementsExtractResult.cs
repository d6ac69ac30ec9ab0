namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>What collecting the BID data form's elements gave.</summary>
    public enum ElementsExtractResult
    {
        Success,
        EmptyData,
        Cancel
    }
}
