/*
 * Contract for applying a row filter taken from a selected tree node.
 */
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IBidBrowserForm
    {
        void SetRowFilter(TreeNode node);
    }
}
