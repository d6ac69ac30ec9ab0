namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>
    /// How the BID data form is shown: a modal dialog that works in its caller's transaction, or a
    /// modeless window whose model work runs from the host's idle events in its own transactions.
    /// </summary>
    public enum FormDialogType
    {
        modal,
        modless
    }
}
