/*
 * Contract for rebuilding a tree view from a list of grouping field names.
 */
using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Interfaces
{
    public interface ITreeViewController
    {
        void UpdateTree(List<string> groupFields);
    }
}
