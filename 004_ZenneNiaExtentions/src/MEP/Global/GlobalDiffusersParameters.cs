/*
 * Holds a public static name string for the chart reader configuration.
 */
namespace ZenneNia.Extentions.MEP.Global
{
    public static class GlobalDiffusersParameters
    {
        public static string chartReaderConfiguration = "T4R_ChartReaderConfiguration";
       
    }
}
