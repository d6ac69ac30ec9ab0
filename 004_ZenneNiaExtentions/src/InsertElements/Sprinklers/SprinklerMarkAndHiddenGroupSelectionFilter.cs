/*
 * Combines the virtual grid mark filter and the hidden group filter in one
 * LogicalAndSelectionFilter and forwards both element and reference checks to it.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using TelveTor.ElementUtils.SelectionFilter;
using ZenneNia.Extentions.InsertElements.VirtualGrid;

namespace ZenneNia.Extentions.InsertElements.Sprinklers
{
    /// <summary>
    /// Filters mark elements and other from HiddenGroupElementSelectionFilter
    /// </summary>
    public class SprinklerMarkAndHiddenGroupSelectionFilter : ISelectionFilter
    {
        /// <summary>
        /// Built in the constructor, so it is set before any AllowElement or AllowReference call.
        /// </summary>
        private LogicalAndSelectionFilter filter;

        public bool AllowElement(Element elem)
        {
            return filter.AllowElement(elem);
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return filter.AllowReference(reference, position);
        }

        public SprinklerMarkAndHiddenGroupSelectionFilter()
        {
            // The mark filter is added first, then the hidden group filter.
            List<ISelectionFilter> filters = new List<ISelectionFilter>();
            filters.Add(new SprinklerVirtualGridElementSelectionFilter());               // Marks for VG
            filters.Add(new ZenneNia.Extentions.InsertElements.VirtualGrid.HiddenGroupElementSelectionFilter());    // To hide ungrouped and already placed
            filter = new LogicalAndSelectionFilter(filters);
        }
    }
}
