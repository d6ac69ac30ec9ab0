/*
 * Change codes for elements, numbered 0 to 26 with no gaps or repeats; INVALID takes 0, so a
 * default or uninitialized value reads as INVALID and not as None.
 */
namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// Обозначает что необходимо сделать с фалом.
    /// </summary>
    public enum ElementChangeType
    {
        /// <summary>
        /// None is 1, not 0, so a test for "no change" must compare with None and not with the
        /// default value.
        /// </summary>
        INVALID = 0,
        None = 1,
        Delete = 2,
        Add = 3,
        ChangePosition = 4,
        ChangeDimension = 5,
        NotFound = 6,
        ChangeForm = 7,
        ChangeHost = 8,
        ChangeCutOffset = 9,
        ChangeInsulationThickness = 10,
        Unjoin = 11,
        ChangedType = 12,
        ChangePositionType = 13,
        ChangePositionSize = 14,
        Deleted = 15,
        NotConnected = 16,
        InvalidChangeType = 17,
        NotFoundStructuralHost = 18,
        NotFoundInReadFile = 19,
        DeletedLinkedWindow = 20,
        DeletedLinkedFileInstance = 21,
        CriticalDamaged = 22,
        OpeningAdded = 23,
        DuctAddedByNLOpening = 24,
        DuctModified = 25,
        HostChanged = 26
    }
}
