/*
 * Three framing location mark names as constants; const values are compiled into each caller, so
 * changing one means rebuilding those callers.
 */
namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    public static class FramingLocationGlobalConstants
    {
        public const string FramingLocationMark = "Location Mark";
        public const string FramingStartLocationMark = "Start Location Mark";
        public const string FramingEndLocationMark = "End Location Mark";
    }
}
