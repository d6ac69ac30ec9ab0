namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.OrientationForm
{
    /// <summary>
    /// Compass conversion type.
    /// </summary>
    public enum CompassType
    {
        /// <summary>
        /// For 8 point compass conversion.
        /// </summary>
        c8Point = 0,
        /// <summary>
        /// For 16 point compass conversion.
        /// </summary>
        c16Point = 1
    }
}
