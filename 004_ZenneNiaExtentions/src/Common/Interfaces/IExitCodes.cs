namespace ZenneNia.Extentions.Common.Interfaces
{
    /// <summary>
    /// Implementers refresh data when the form closes.
    /// </summary>
    public interface IExitCodes
    {
        /// <summary>
        /// Invokes data update event for recalculation.
        /// </summary>
        void CloseDataRefresh();
    }
}
