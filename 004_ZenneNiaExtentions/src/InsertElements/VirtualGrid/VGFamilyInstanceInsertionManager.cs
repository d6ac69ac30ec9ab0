using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using ZenneNia.Extentions.InsertElements.HiddenGroup;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;
using ZenneNia.Extentions.InsertElements.Diffusers;
using ZenneNia.Extentions.InsertElements.Sprinklers;
using ZenneNia.Extentions.Utilities;
using TelveTor.Geometry;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.SelectionFilter;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// Drives insertion of a chosen family type onto a virtual grid family instance and records the
    /// resulting groups in the project. It holds the UI application so the family type prompt can
    /// be shown.
    /// </summary>
    public class VGFamilyInstanceInsertionManager
    {
        private UIApplication _uiApp;

        public VGFamilyInstanceInsertionManager(UIApplication uiApp)
        {
            this._uiApp = uiApp;
        }

        /// <summary>
        /// Insert to virtual grid the family symbol selected through a UI element.
        /// Takes virtual grid SubComponent data information and places elements on virtual grid's origin according to parameterts established from user.
        /// </summary>
        /// <param name="doc">The document to process.</param>
        public void InsertToVirtualGrid(Document doc, bool groupInsertedElements, string formCaption)
        {
            List<ISelectionFilter> selFilters = new List<ISelectionFilter>();
            selFilters.Add(new DiffuserVirtualGridElementSelectionFilter());
            selFilters.Add(new HiddenGroupElementSelectionFilter());

            // Only elements passing both filters can be picked, so the choice is limited to
            // diffuser virtual grids that also satisfy the hidden group filter.
            LogicalAndSelectionFilter logAndSelFilter = new LogicalAndSelectionFilter(selFilters); 

            // A null result means nothing valid was selected, and the method ends with no changes.
            FamilyInstance virtualGridFamilyInstance = VirtualGridSubcomponent.GetVirtualGridFromSelectionOrPrompt(doc, logAndSelFilter);
            if (virtualGridFamilyInstance == null)
                return;

            // The room is required because the temporary floor, the placement and the grouping all
            // work from it. If there is none, nothing is inserted.
            SpatialElement se = virtualGridFamilyInstance.GetSpatialElement(false);
            if (se == null)
                return;

            DiffuserInsertManager diffInserter = new DiffuserInsertManager();
            // The same inserter instance is handed to the grid manager and later given the
            // temporary floor, so both see one host setup.
            VirtualGridManager vgInfo = new VirtualGridManager(virtualGridFamilyInstance, diffInserter, se, true);

            // A null GridInfo means the grid data could not be read, so no coordinates exist to
            // place on.
            if (vgInfo.GridInfo == null)
                return;

            FamilySymbol symbolToPlaceOnCoords = FamilySymbolSelectionUtils.PromptUserToSelectFamilySymbol(this._uiApp, BuiltInCategory.OST_DuctTerminal, formCaption);

            if (symbolToPlaceOnCoords != null)
            {
                try
                {
                    // Any failure is ignored, and the elevation the grid already holds is kept.
                    vgInfo.RecalculateDiffuserElevation(virtualGridFamilyInstance.GetLocationPointPoint());
                }
                catch (System.Exception)
                {

                }
                
                    // Coordinates are taken after the elevation update so the points and the
                    // temporary floor share the same height.
                    XYZ[,] coords = vgInfo.GetCoords();

                    // Create temporary floor
                    Floor tmpFloor = ZenneNia.Extentions.InsertElements.HiddenGroup.InsertMehods.CreteTmpFloor(se, vgInfo.GridInfo.Diffuser_Elevation);

                    // If base host is a wall, design diffusers are placed on floor in order desired families are present.
                    // Temporary floor allows diffuser element to place on coords
                    diffInserter.TmpFloor = tmpFloor;

                    // If base host is a wall, design diffusers are placed on floor in order desired families are present.
                    // Temporary floor allows diffuser element to place on coords
                    if (tmpFloor != null)
                        vgInfo.GridInfo.FaceBasedReplaceWithFloor = true;

                    try
                    {
                        vgInfo.InsertManager = diffInserter;

                        // Placement has to happen while the temporary floor exists, because
                        // wall-hosted face-based families are placed on that floor instead.
                        List<InsertedElement> elems = SpecialGrid.PlaceOnCoords(diffInserter, doc, coords, symbolToPlaceOnCoords, se, null);

                        // Without grouping the placed diffusers are left as they are.
                        if (groupInsertedElements)
                        {
                            // The new group is bound to the virtual grid by its id, with the
                            // object-to-placeholder binding type.
                            GroupToGroupBinding gtgb = new GroupToGroupBinding(GroupToGroupBindingType.ObjectToPalceHolder, vgInfo.VGridID);

                            // Group desing diffusers
                            string diffsGroupId = Guid.NewGuid().ToString();
                            // A fresh GUID keeps each inserted set's group id distinct from every
                            // earlier one.
                            RvtGroup.MakeGroupXY(elems, se, "--INVALID--", gtgb, diffsGroupId, vgInfo);

                            // Register virtual grid group
                            GroupProjectInfoPersistence gpFile = GroupProjectInfoPersistence.Init(doc, true);
                            // The grid group is registered before the placed group, and BindToGroup
                            // runs only after both are stored.
                            gpFile.SetGroupIds(vgInfo.VGridID, vgInfo.VgElements.ToElementIds());
                            gpFile.Serialize(false);

                            // Register diffuser grid group
                            gpFile = GroupProjectInfoPersistence.Init(doc, true);
                            // Persistence is initialised again before the second registration, so each
                            // Serialize call writes its own set of ids.
                            gpFile.SetGroupIds(diffsGroupId, elems.ToElementIds());
                            gpFile.Serialize(false);

                            // Bind diffusers to virtual grid group
                            vgInfo.BindToGroup(diffsGroupId);
                        }
                    }
                    catch
                    {

                    }

                    // Delete temporary floor
                    if (tmpFloor != null)                
                        DocumentUtils.DeleteElement(tmpFloor);                
            }
        }

        /// <summary>
        /// This follows the diffuser flow, but uses the sprinkler inserter and filter and places
        /// elements on an explicit level.
        /// </summary>
        public void InsertToVirtualGridSprinkler(Document doc, bool groupInsertedElements, string caption)
        {
            FamilyInstance virtualGridFamilyInstance = VirtualGridSubcomponent.GetVirtualGridFromSelectionOrPrompt(doc, new SprinklerMarkAndHiddenGroupSelectionFilter());
            if (virtualGridFamilyInstance == null)
                return;

            SpatialElement se = virtualGridFamilyInstance.GetSpatialElement(false);
            if (se == null)
                return;

            SprinklerInsertManager sprInserter = new SprinklerInsertManager();
            VirtualGridManager vgInfo = new VirtualGridManager(virtualGridFamilyInstance, sprInserter, se, true);

            if (vgInfo.GridInfo == null)
                return;

            FamilySymbol symbolToPlaceOnCoords = FamilySymbolSelectionUtils.PromptUserToSelectFamilySymbol(this._uiApp, BuiltInCategory.OST_Sprinklers, caption);

            if (symbolToPlaceOnCoords != null)
            {
                try
                {
                    // The grid origin takes its Z from the grid instance's location. If that
                    // lookup fails, the original origin is kept.
                    vgInfo.GridInfo.Origin = new XYZ(vgInfo.GridInfo.Origin.X, vgInfo.GridInfo.Origin.Y, virtualGridFamilyInstance.GetLocationPointPoint().Z);
                }
                catch (System.Exception)
                {
                }
 
                    // The coordinates are read after the origin change so they carry the
                    // instance's height.
                    XYZ[,] coords = vgInfo.GetCoords();

                    // Create temporary floor
                    Floor tmpFloor = ZenneNia.Extentions.InsertElements.HiddenGroup.InsertMehods.CreteTmpFloor(se, vgInfo.GridInfo.Diffuser_Elevation);

                    // Without this floor, sprinklers hosted on a wall face would have no
                    // horizontal face to attach to at the grid points.
                    sprInserter.TmpFloor = tmpFloor;

                    // If base host is a wall, sprinklers are placed on floor in order to desired families are present.
                    // Temporary floor allows sprinkler element to place on coords
                    if (tmpFloor != null)
                        vgInfo.GridInfo.FaceBasedReplaceWithFloor = true;

                    try
                    {

                        // The level is looked up from the grid instance's elevation, so the placed
                        // sprinklers belong to the level the grid sits on.
                        Level level = LevelUtils.GetLevelByElevation(virtualGridFamilyInstance.GetLocationPointPoint().Z, true, doc);

                        List<InsertedElement> elems = SpecialGrid.PlaceOnCoords(sprInserter, doc, coords, symbolToPlaceOnCoords, se, level);

                        // Group desing diffusers
                        string sprGroupId = Guid.NewGuid().ToString();
                        ZenneNia.Extentions.InsertElements.VirtualGrid.Binding.GroupToGroupBinding gtgb = new ZenneNia.Extentions.InsertElements.VirtualGrid.Binding.GroupToGroupBinding(ZenneNia.Extentions.InsertElements.VirtualGrid.Binding.GroupToGroupBindingType.ObjectToPalceHolder, vgInfo.VGridID);
                        
                        RvtGroup.MakeGroupXY(elems, se, "--INVALID--", gtgb, sprGroupId, vgInfo);

                        // Register virtual grid group
                        GroupProjectInfoPersistence gpFile = GroupProjectInfoPersistence.Init(doc, true);
                        // The grid group is registered before the sprinkler group, and the binding
                        // comes last, once both ids are stored.
                        gpFile.SetGroupIds(vgInfo.VGridID, vgInfo.VgElements.ToElementIds());
                        gpFile.Serialize(false);

                        // Register diffuser grid group
                        gpFile = GroupProjectInfoPersistence.Init(doc, true);
                        // Persistence is re-initialised so this write does not reuse the state of
                        // the previous serialisation.
                        gpFile.SetGroupIds(sprGroupId, elems.ToElementIds());
                        gpFile.Serialize(false);

                        // Bind diffusers to virtual grid group
                        vgInfo.BindToGroup(sprGroupId);

                    }
                    catch
                    {

                    }

                    // Delete temporary floor
                    if (tmpFloor != null)
                        DocumentUtils.DeleteElement(tmpFloor);
                
            }
        }

    }
}
