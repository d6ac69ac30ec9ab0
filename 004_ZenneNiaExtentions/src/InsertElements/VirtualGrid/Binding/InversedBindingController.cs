/*
 * Re-syncs the family instances of a virtual grid's bound group with the grid's current
 * coordinates. CheckBinding reads the coordinates and the group's elements, reconciles them with
 * the group ids stored in GroupProjectInfoPersistence, keeps the XY elements, updates them using
 * the first one as template, moves them onto the coordinates and refreshes. Reconciliation deletes
 * elements in the document, so it runs before any element is moved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.HiddenGroup;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Binding
{
    public class InversedBindingController : IVirtualGridBindingController
    {
        public List<InsertedElement> CheckBinding(IVirtualGridManager vgManger)
        {
            try
            {
                var coords = vgManger.GetCoords();
                var vgGroupElements = RvtGroup.GetGroupElementsVG(vgManger.Space, vgManger.Binding.BindsToGroup);

                //Delete Elements in Space removed extra from binding group
                GroupProjectInfoPersistence gpi = GroupProjectInfoPersistence.Init(vgManger.Doc, true);
                var groupIds = gpi.GetGroupIds(vgManger.Binding.BindsToGroup);
                // Elements absent from the stored ids are deleted here, so only listed ones reach
                // the XY update below.
                vgGroupElements = SynchronizeBindedGroupElementsFromProjectInfo(vgGroupElements, groupIds);

                var vgGroupElementsXY = vgManger.GetGroupElementsXY(vgGroupElements);
                
                if (vgGroupElementsXY.Count > 0)
                {
                    // The first XY element is the template and supplies the level; it is passed by
                    // ref, so the call may replace it.
                    var templateFi = vgGroupElementsXY[0].Fi;
                    var topLevel = TelveTor.ElementUtils.LevelUtils.GetLevel(templateFi);
                    vgGroupElementsXY = RvtGroup.UpdateGroupElementsXYAuto(vgManger.InsertManager, ref templateFi, vgGroupElementsXY, vgManger.RealSubComponentCount,
                        coords, vgManger.Doc, vgManger.VGridID, topLevel, false, false, false, vgManger, true);

                    PlacementGridUtilities.MoveXYElementsToPoints(vgGroupElementsXY, coords);
                    try
                    {
                        // A failing refresh is ignored; the moved elements are still returned.
                        InsertMehods.UpdateRefreshBeforModifying(vgManger.Doc, vgGroupElementsXY[0].Fi, false);
                    }
                    catch
                    {
                    }
                    return vgGroupElementsXY;
                }
            }
            catch (Exception e)
            {
                DebugUtils.WriteLine("public void CheckBinding(GroupToGroupBinding groupToGroupBinding)", e);
            }
            // Null comes back both when no XY elements remain and when an exception was logged, so
            // callers must handle null.
            return null;
        }

        private List<FamilyInstance> SynchronizeBindedGroupElementsFromProjectInfo(List<FamilyInstance> vgGroupElements, List<int> groupIds)
        {
            // With no stored ids the list is returned unchanged and nothing is deleted.
            if (groupIds != null)
            {
                //Delete Elements in Space removed extra from binding group
                var vgGroupElementsTemp = new List<FamilyInstance>();
                foreach (var fi in vgGroupElements)
                {
                    // Example: elements with ids 5 and 7 against stored ids [5] keep 5 and delete
                    // 7; null entries are dropped without deleting.
                    if (fi != null && groupIds.Any(x => x == fi.Id.IntegerValue))
                        vgGroupElementsTemp.Add(fi);
                    else if (fi != null)
                        DocumentUtils.DeleteElement(fi.Document, fi);
                }

                //No exist Element for ids in projectInfo
                if (vgGroupElements.Count > 0)
                {
                    // Runs backwards because RemoveAt shifts later indices, which a forward loop
                    // would skip.
                    for (int i = groupIds.Count - 1; i >= 0; i--)
                    {
                        if (!vgGroupElements.Any(x => x != null && x.Id.IntegerValue == groupIds[i]))
                        {
                            ElementId id = new ElementId(groupIds[i]);
                            // Ids equal to -1 are neither deleted nor removed from the list.
                            if (id.IntegerValue != -1)
                            {
                                DocumentUtils.DeleteElement(vgGroupElements[0].Document, id);
                                groupIds.RemoveAt(i);
                            }
                        }
                    }

                }

                return vgGroupElementsTemp;
            }
            return vgGroupElements;
        }
    }
}
