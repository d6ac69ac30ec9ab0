namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    /// <summary>
    /// Where inserted elements sit along their line. The rules configuration grid offers Start,
    /// Center, End_ and StartEnd (stored as numbers); the placement rules read them under their
    /// own names, which are therefore the same values (Left is the start side, Right the end side).
    /// </summary>
    public enum Justification
    {
        Start = 0,
        Center = 1,
        End_ = 2,
        StartEnd = 3,
        Begin = Start,
        Centre = Center,
        End = End_,
        Finish = End_,
        Middle = 4,
        Distributed = 5,
        Left = Start,
        Right = End_
    }
}
