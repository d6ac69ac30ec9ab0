using System.Collections.Generic;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// Brings the group a virtual grid is bound to in line with the grid: its members, their count
    /// and their places.
    /// </summary>
    public interface IVirtualGridBindingController
    {
        /// <summary>The bound group's members after the update; null when there are none.</summary>
        List<InsertedElement> CheckBinding(IVirtualGridManager vgManager);
    }
}
