/*
 * Holds two key-value row filter lists, one of them named for the grid, and a list of sort
 * strings.
 */
using System.Collections.Generic;
using TelveTor.ElementExtentions.StorageClasses;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Interfaces
{
    public interface IBidBrowserSort
    {
        List<KeyValue> RowFilter { get; set; }

        List<KeyValue> RowFilterGrid { get; set; }

        List<string> Sort { get; set; }
    }
}
