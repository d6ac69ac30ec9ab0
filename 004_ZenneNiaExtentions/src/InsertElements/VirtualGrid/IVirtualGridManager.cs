using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// A virtual grid placed in a room or space: its members, settings and binding, as the grid
    /// dialog, the grouping and the binding controllers work with it.
    /// </summary>
    public interface IVirtualGridManager
    {
        Document Doc { get; }
        SpatialElement Space { get; }
        VirtualGrid VGrid { get; }
        VirtualGridInfo GridInfo { get; }
        /// <summary>The group id of the grid's members.</summary>
        string VGridID { get; }
        /// <summary>The grid member the manager was made from.</summary>
        FamilyInstance VgSubComponent { get; }
        /// <summary>The type of the grid's members.</summary>
        FamilySymbol GridFs { get; }
        GroupToGroupBinding Binding { get; }
        LockedGroupExtendInfo ExtendedInfo { get; }
        IElementInsertion InsertManager { get; }
        /// <summary>The number of grid points, so the number of members the grid should have.</summary>
        int RealSubComponentCount { get; }
        /// <summary>Whether the members' elevation may be set (it is not when they sit on a host).</summary>
        bool CanChangeElementElevation { get; }

        XYZ[,] GetCoords();
        /// <summary>Whether value is allowed for the grid setting of that name.</summary>
        bool CheckRule(string name, double value);
        List<InsertedElement> GetGroupElementsXY(List<FamilyInstance> groupElements);
        void UpdateVirtualGridProxy(VirtualGridInfo gridInfo, string vGridId, GroupToGroupBinding binding, bool moveElements);
        void CheckBinding(GroupToGroupBinding binding);
    }
}
