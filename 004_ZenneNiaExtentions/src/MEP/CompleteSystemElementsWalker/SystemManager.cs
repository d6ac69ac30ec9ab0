/*
 * Nests a connection-status enum inside the partial SystemManager class, naming the fitting cases
 * a connection can fall into.
 */
namespace ZenneNia.Extentions.MEP.CompleteSystemElementsWalker
{
    public partial class SystemManager
    {
        public enum ConnectionStatus
        {
            /// <summary>
            /// Empty is first and has no explicit value, so it is zero and the default of any unset
            /// status.
            /// </summary>
            Empty,
            ConnectedToFittingWithDistribution,
            ConnectedToFittingWithRange,
            ConnectedToClosingFitting,
            EndingFitting,
        }
    }
}
