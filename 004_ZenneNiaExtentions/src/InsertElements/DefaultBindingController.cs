/*
 * Re-syncs a virtual grid's bound group with the grid and returns the updated elements.
 * CheckBinding collects the bound group's family instances and the group ids stored in project
 * info. SynchronizeBindedGroupElementsFromProjectInfo then deletes the instances and stored ids
 * that do not match each other. The surviving elements are recomputed against the grid coordinates
 * and moved onto those points. It returns null on any exception or when no element survives.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using ZenneNia.Extentions;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using ZenneNia.Extentions.InsertElements.Grouping;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;


namespace ZenneNia.Extentions.InsertElements
{
    public class DefaultBindingController : IVirtualGridBindingController
    {
        public List<InsertedElement> CheckBinding(IVirtualGridManager vgManger)
        {
            try
            {
                XYZ[,] coords = vgManger.GetCoords();
                List<FamilyInstance> ofiList = ZenneNia.Extentions.InsertElements.Grouping.RvtGroup.GetGroupElements(vgManger.Space, vgManger.Binding.BindsToGroup);

                // Project info persistence to check if inserted element was deleted by mistake
                GroupProjectInfoPersistence switcher = GroupProjectInfoPersistence.Init(vgManger.Doc, true);
                // May be null, in which case synchronization returns the collected instances
                // unchanged.
                List<int> groupIds = switcher.GetGroupIds(vgManger.Binding.BindsToGroup);

                // Synchronization
                ofiList = SynchronizeBindedGroupElementsFromProjectInfo(ofiList, groupIds);

                List<InsertedElement> updatedGroupElements = ZenneNia.Extentions.InsertElements.Grouping.RvtGroup.GetGroupElementsXY(ofiList);

                // An empty list skips the update and falls through to return null.
                if (updatedGroupElements.Count > 0)
                {
                    // The first element serves as master and supplies the level; it is passed by
                    // ref, so the update call may replace it.
                    FamilyInstance master = updatedGroupElements[0].Fi;
                    Level level = master.GetLevel();

                    updatedGroupElements = Grouping.RvtGroup.UpdateGroupElementsXYAuto(vgManger.InsertManager, ref master, updatedGroupElements, vgManger.RealSubComponentCount, coords, vgManger.Doc, vgManger.VGridID, level, false, true, true, vgManger, false);

                    PlacementGridUtilities.MoveXYElementsToPoints(updatedGroupElements, coords);

                    return updatedGroupElements;
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine("public void CheckBinding(GroupToGroupBinding groupToGroupBinding)", exc);
            }

            return null;
        }

        /// <summary>
        /// Synchronizes ProjectInfoSwithcer - FamilyInstances list with GroupId - FamilyInstances list with ProjectInfoSwithcer - GroupId
        /// </summary>
        private List<FamilyInstance> SynchronizeBindedGroupElementsFromProjectInfo(List<FamilyInstance> vgGroupElements, List<int> groupIds)
        {
            // All good
            if (groupIds == null)
            {
                return vgGroupElements;
            }

            // Only instances whose id appears in groupIds are kept; any other non-null instance is
            // deleted from its document. Example: with ids [10, 20, 30] and instances 10 and 40,
            // instance 10 is kept and 40 is deleted.
            List<FamilyInstance> result = new List<FamilyInstance>();
            // Taken before any deletion; it stays null for an empty or all-null list, which skips
            // the second pass.
            Document doc = vgGroupElements.Where(x => x != null).Select(x => x.Document).FirstOrDefault();

            // remove all elements which is not exists or deleted !!!
            foreach (FamilyInstance fi in vgGroupElements)
            {
                if (fi != null && groupIds.Any(x => x == fi.Id.IntegerValue))
                {
                    result.Add(fi);
                }
                else if (fi != null)
                {
                    // Null entries are skipped; only real instances are deleted.
                    fi.Document.DeleteElement(fi);   // Delete duplicate
                }
            }

            // Delete redundant virtual grid groups
            if (doc != null)
            {
                // Walks backwards so RemoveAt does not shift entries still to be visited. Each
                // stored id with no matching instance is deleted and dropped from the caller's
                // list; continuing the example, 30 and 20 go, leaving [10].
                for (int i = groupIds.Count - 1; i >= 0; i--)
                {
                    if (!vgGroupElements.Any(x => { if (x != null) { return x.Id.IntegerValue == groupIds[i]; } return false; }))
                    {
                        ElementId groupId = new ElementId(groupIds[i]);

                        // Ids of -1 are neither deleted nor removed.
                        if (groupId.IntegerValue != -1)
                        {
                            doc.DeleteElement(groupId);
                            groupIds.RemoveAt(i);
                        }
                    }
                }
            }

            return result;
        }
    }
}
