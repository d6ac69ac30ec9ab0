/*
 * Contract for reacting to a tree node selection by updating a DataGridView passed by reference.
 */
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Interfaces
{
    /// <summary>
    /// Interface ITreeViewNodeCommandsProceeder.
    /// </summary>
    public interface ITreeViewNodeCommandsProceeder
    {
        void AfterSelect(ref DataGridView dataGridView, TreeNode node);
    }
}
