/*
 * Looks up the family instances belonging to one group inside a Revit space by passing the space
 * and group ID straight to RvtGroup.GetGroupElementsVG and returning its list unchanged.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB.Mechanical;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Grouping;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.InsertElements.Grouping;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    public class VirtualGridGroupingManager:IGroupingManager
    {
        public List<FamilyInstance> GetGroupElementsVG(Space space, string groupID)
        {
            return RvtGroup.GetGroupElementsVG(space, groupID);
        }
    }
}
