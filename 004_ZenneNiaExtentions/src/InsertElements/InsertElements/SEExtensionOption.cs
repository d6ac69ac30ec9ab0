namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    /// <summary>
    /// Which ends of a line get the start/end extension. The grid offers None, StartEnd, Start and
    /// End_; the placement rules read the same values as OPT_NONE and EXT_*_BY_LONG_EXT.
    /// Optional1 marks an option not given by the caller.
    /// </summary>
    public enum SEExtensionOption
    {
        None = 0,
        StartEnd = 1,
        Start = 2,
        End_ = 3,
        OPT_NONE = None,
        EXT_BOTH_BY_LONG_EXT = StartEnd,
        EXT_START_BY_LONG_EXT = Start,
        EXT_END_BY_LONG_EXT = End_,
        EXT_START_BY_SHORT_EXT = 4,
        EXT_END_BY_SHORT_EXT = 5,
        External = 6,
        Optional1 = 7
    }
}
