/*
 * Keeps a browser's sort fields and two row filter lists behind the IBidBrowserSort properties.
 * All three start as empty lists, so callers can clear or add to them at once. The setters replace
 * the lists.
 */
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Controls.Modify3.Interfaces;
using TelveTor.ElementExtentions.StorageClasses;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Controllers
{
  public class SortEPP : IBidBrowserSort
  {
    public List<string> Sort
    {
      get
      {
        return sort;
      }
      set
      {
        sort = value;
      }
    }
    public List<KeyValue> RowFilter
    {
      get
      {
        return rowFilter;
      }
      set
      {
        rowFilter = value;
      }
    }
    public List<KeyValue> RowFilterGrid
    { get { return rowFilterGrid; } set { rowFilterGrid = value; } }

    private List<string> sort = new List<string>();
    private List<KeyValue> rowFilter = new List<KeyValue>();
    private List<KeyValue> rowFilterGrid = new List<KeyValue>();
  }
}
