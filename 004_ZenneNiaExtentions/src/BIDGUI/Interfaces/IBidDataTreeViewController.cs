/*
 * Contracts for tree controllers: one rebuilds its tree on request, and the derived one also
 * exposes a settable UcBidData control.
 */
using ZenneNia.Extentions.BIDGUI.UserControls;

namespace ZenneNia.Extentions.BIDGUI.Interfaces
{
    public interface IBidDataTreeViewController : ITreeViewController
    {
        UcBidData BidData { get; set; }
    }

    public interface ITreeViewController
    {
        void UpdateTree();
    }
}
