namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{
    /// <summary>
    /// Digits for orientation functions.
    /// </summary>
    public enum RoundingDigits
    {
        /// <summary>
        /// Zero decemal placess.
        /// </summary>
        [Localized("globalCaption0DecPlaces", "0 decimal placess")]
        Zero = 0,

        /// <summary>
        /// One decemal placess.
        /// </summary>
        [Localized("globalCaption1DecPlaces", "1 decimal placee")]
        One = 1,

        /// <summary>
        /// Two decimal placess.
        /// </summary>
        [Localized("globalCaption2DecPlaces", "2 decimal placess")]
        Two = 2
    }
}
