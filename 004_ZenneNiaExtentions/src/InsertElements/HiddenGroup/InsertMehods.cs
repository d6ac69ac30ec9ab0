/*
 * Static Revit commands that place instances of a family type as a grid inside a room or space,
 * record them as a named group, and later reopen, refresh, select or clean up those groups.
 * Insertion runs in this order: take a spatial element from the selection, pick a host wall, pick
 * a family type, lay out grid coordinates, place instances, group them under a new GUID, persist
 * the member ids in project storage, then hand the first instance to VirtualGridManager for its
 * parameter form. The manage, select and update commands start either from a grouped instance or
 * from the stored group list, and refresh it before use. OriginFamilyName and OriginFileName are
 * shared static state set by SetPrefix from the document's unit system, so SetPrefix must run
 * before anything reads them.
 */
#region Namespaces
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Serialization;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.SelectionFilter;
using TelveTor.Geometry;
using TelveTor.MepUtils;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Tallenex.Gui;
using Tallenex.Mui;
using ZenneNia.Extentions.BID;
using ZenneNia.Extentions.BID.WallJoins;

using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;
using ZenneNia.Extentions.Licence;
using ZenneNia.Extentions.Utilities;
using ZenneNia.ExcelReader;
using ZenneNia.UnitUtilities;
using Autodesk.Revit.DB.ExtensibleStorage;

#endregion

namespace ZenneNia.Extentions.InsertElements.HiddenGroup
{
    /// <summary>
    /// Holds no instance state; the two static name fields are the only data shared between calls,
    /// and they keep their values across documents until SetPrefix runs again.
    /// </summary>
    public static class InsertMehods
    {
        /// <summary>
        /// Empty until SetPrefix runs; LoadUnloadedFamilies compares loaded family names against
        /// it.
        /// </summary>
        public static string OriginFamilyName = "";
        /// <summary>
        /// File name appended to the library folder when the origin family has to be loaded; also
        /// empty until SetPrefix runs.
        /// </summary>
        public static string OriginFileName = "";
        /// <summary>
        /// Derives both origin names from the document's display unit system. IMPERIAL gives
        /// I_Planning_Origin and I_Planning_Origin.rfa, and METRIC gives M_Planning_Origin and
        /// M_Planning_Origin.rfa. Any other unit value leaves the prefix empty, giving
        /// Planning_Origin. The results go into static fields, so the last document passed wins for
        /// every later caller.
        /// </summary>
        public static void SetPrefix(Document doc)
        {
            string prefix = "";
            switch (doc.DisplayUnitSystem)
            {
                case DisplayUnit.IMPERIAL:
                    prefix = "I_";
                    break;
                case DisplayUnit.METRIC:
                    prefix = "M_";
                    break;
            }
            OriginFamilyName = prefix + "Planning_Origin";
            OriginFileName = prefix + "Planning_Origin.rfa";
        }

        /// <summary>
        /// Ensures the origin family is in the active document. It looks for a loaded family with
        /// the current OriginFamilyName whose parameter reads 0 and which passes
        /// IsValidOriginFamily. Only if none qualifies does it load the .rfa from the library
        /// folder, overwriting any family of the same name. It reads OriginFamilyName without
        /// setting it, so SetPrefix must be called first. Every exception is written to the debug
        /// log and swallowed, so a failed load is silent to the caller.
        /// </summary>
        public static void LoadUnloadedFamilies(UIApplication uiApp, string libraryPath)
        {
            try
            {
                // INSERT ALL UNLOADED FAMILIES
                Document doc = uiApp.ActiveUIDocument.Document;
                FilteredElementCollector col = new FilteredElementCollector(doc);
                // Family elements are scanned rather than family instances, so a family counts as
                // present even when nothing in the model is placed from it.
                List<Element> listOfFamilies = col.OfClass(typeof(Family)).ToList();
                bool findOrigin = false;
                foreach (Element fi in listOfFamilies)
                {
                    if (fi == null) continue;
                    if (fi.Name != OriginFamilyName) continue;

                    // A missing parameter yields the default -1, which fails the test below just
                    // as any other non-zero value does.
                    int pEnable = fi.GetParameterValueAsInteger((BuiltInParameter)ParameterEnabled.VirtualGrid.VirtualGridCategoryCode(), -1);

                    if ((pEnable == 0))
                    {
                        // IsValidOriginFamily opens the family for editing, which is costly, so it
                        // runs only for families that already matched both the name and the
                        // parameter value.
                        if (fi is Family && IsValidOriginFamily(fi as Family))
                        {
                            findOrigin = true;
                        }
                    }
                }

                string libLoc = LibraryUtilities.GetLibraryLocation(doc.DisplayUnitSystem, libraryPath, false);
                // The load path is formed by plain concatenation with OriginFileName, so
                // libraryPath must already end with a directory separator.
                libLoc = libraryPath;

                bool quiet = false;
                // Initial value for the by-ref outcome that the loader can update.
                LoadFamilyResult loadFamilyResult = LoadFamilyResult.AlreadyExists;

                // Loading happens only when no qualifying origin family was found, so an existing
                // valid one is never replaced. A same-named family that failed the checks is
                // overwritten by the load.
                if (!findOrigin)
                {
                    FamilyLoaderUtilities.LoadFamilyOverwriteExisting(uiApp, (libLoc + OriginFileName), quiet, ref loadFamilyResult, ConfigAppDomain.GetComponentDisplayName());
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(ex);
            }
        }
        /// <summary>
        /// Runs the interactive insertion for a grid hosted by a temporary floor. It needs an
        /// element in a space already in the current selection, then asks for a wall and a family
        /// type, places the grid and opens the parameter form. If the selection holds nothing in a
        /// space, it returns Succeeded without prompting.
        /// </summary>
        public static Result InsertHiddenGroup(UIApplication uiApp, string libraryPath, string formCaption = "")
        {
            Document _doc = uiApp.ActiveUIDocument.Document;
            // Refreshes the shared origin names for this document before any step that may read
            // them.
            SetPrefix(_doc);

            SpatialElement spatialElement = null;
            // TRY TO CATCH IF USER SELECTED SPACE FIRST
            Element selectedSpace = SelectionUtils.GetElementInSpace(uiApp.ActiveUIDocument);
            // With no selected element in a space, the whole body is skipped and the command
            // reports Succeeded.
            if (selectedSpace != null)
            {
                spatialElement = ElementInfoCS.GetSpatialElement(selectedSpace, false);
                if (spatialElement == null)
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoSpaceFound"), MessageBoxIcon.Asterisk, true, false);
                    return Result.Failed;
                }
                // A spatial element without bounds gives no outline to lay a grid in, so the
                // command stops here with Failed.
                if (!SpatialElementUtils.SpatialElementHasBounds(spatialElement))
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageVGNoSpaceBoundary"), MessageBoxIcon.Asterisk, true, false);
                    return Result.Failed;
                }

                // The wall is first requested by normal element picking. If that yields no wall
                // (the as-cast turns anything else into null), a second pick is made at the height
                // of the spatial element's location point.
                Wall clickedWall = SelectionUtils.PromptUserToSelectInModel(uiApp.ActiveUIDocument, ObjectType.Element, new TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter(new BuiltInCategory[] { BuiltInCategory.OST_Walls }, false),
                    Localization.GetString("messageSelectWall"), true) as Wall;
                if (clickedWall == null)
                {
                    clickedWall = VGSelectionUtilities.PickWallByPoint(uiApp.ActiveUIDocument, LocationUtils.GetLocationPointPoint(spatialElement).Z, "");
                }

                if (clickedWall != null)
                {
                    // The selection is cleared so the element picked earlier does not stay
                    // selected while the type picker is open.
                    uiApp.ActiveUIDocument.Selection.Elements.Clear();
                    List<int> catId = new List<int>();
                    HashSet<ElementId> filteredCategories = new HashSet<ElementId>();
                    // catId and filteredCategories are filled here, and filteredCategories then
                    // limits the type picker. No exclusion set is passed, unlike the wall-hosted
                    // insertion.
                    CategoryBrowserForm.FillCategories(uiApp.ActiveUIDocument.Document, ref filteredCategories, null, catId);
                    FamilySymbol fs = FamilySymbolSelectionUtils.PromptToSelectFamilySymbol(uiApp, Localization.GetString("FormSelectFamilyType"),
                        ElementFilterUtils.FilterOutByFamilyHostingBehaviour(filteredCategories, _doc));

                    if (fs != null)
                    {
                        // The grid setup steps run in order. The bounding rectangle is computed
                        // into vgInfo, vgInfo is copied into the grid, and only then is the
                        // elevation recomputed from vgInfo.Origin, so it uses the origin the
                        // rectangle step left there. The resulting elevation is copied back so
                        // vgInfo and the grid agree.
                        VirtualGrid.VirtualGrid virtualGrid = new VirtualGrid.VirtualGrid(_doc, spatialElement, clickedWall, fs);
                        VirtualGridInfo vgInfo = new VirtualGridInfo(clickedWall, false);
                        virtualGrid.CalculateBoundingRectangle(_doc, vgInfo);
                        virtualGrid.SetInfo(vgInfo);
                        virtualGrid.RecalculateDiffuserElevation(vgInfo.Origin);
                        vgInfo.Diffuser_Elevation = virtualGrid.Diffuser_Elevation;

                        // The temporary floor is created at the diffuser elevation and handed to
                        // the insert manager below. It can be null if creation failed; later steps
                        // check for null before using it.
                        Floor fl = CreteTmpFloor(spatialElement, vgInfo.Diffuser_Elevation);

                        {
                            // The coordinate array is passed as is to PlaceOnCoords, which returns
                            // one entry per element it placed.
                            XYZ[,] refCoords = virtualGrid.CalculateCoordinates(true);

                            // Diffuser insert delegate manager
                            DiffuserInsertManager diffuserEd = new DiffuserInsertManager();
                            diffuserEd.TmpFloor = fl;

                            // The placement level is looked up at the space's level elevation plus
                            // the diffuser elevation: a level at 10 with a diffuser elevation of 9
                            // gives a lookup at 19. Without a level on the spatial element, levelN
                            // stays null and is passed as null.
                            Level levelN = null;
                            Level level = LevelUtils.GetLevel(spatialElement);
                            if (level != null)
                            {
                                levelN = LevelUtils.GetLevelByElevation(level.Elevation + virtualGrid.Diffuser_Elevation, true, _doc);
                            }

                            List<InsertedElement> listInserted = SpecialGrid.PlaceOnCoords(diffuserEd, _doc, refCoords, fs, spatialElement, levelN);

                            if (listInserted.Count > 0)
                            {
                                // A fresh GUID string names the group, so every insertion produces
                                // a separate group, even for the same space and type.
                                string groupNameUid = Guid.NewGuid().ToString();

                                // The instances are grouped, and their ids are then written to
                                // project storage under the same GUID. UpdateAllVirtualGroups
                                // reads the groups back from that storage.
                                RvtGroup.MakeGroupSubcomponents(listInserted, groupNameUid, vgInfo, spatialElement, null, new LockedGroupExtendInfo());
                                GroupProjectInfoPersistence pip = GroupProjectInfoPersistence.Init(_doc, true);
                                pip.SetGroupIds(groupNameUid, InsertedElement.ToElementIds(listInserted));
                                pip.Serialize(false);
                                // The first placed instance stands for the whole group when the
                                // manager is built.
                                if (listInserted[0].Fi != null)
                                {

                                    VirtualGridManager vgManager = new VirtualGridManager(listInserted[0].Fi, diffuserEd, spatialElement, true);
                                    if (vgManager.GridInfo != null)
                                    {
                                        // UPDATE FACE BASED PROPERTY
                                        if (fl != null)
                                        {
                                            // Records that the group was placed with a temporary
                                            // floor, so ManageHiddenGroup knows to recreate one
                                            // before editing.
                                            vgManager.GridInfo.FaceBasedReplaceWithFloor = true;
                                        }
                                        try
                                        {
                                            // A failure while recomputing the elevation from the
                                            // placed instance is ignored, and the form still opens
                                            // with the earlier value.
                                            vgManager.RecalculateDiffuserElevation(LocationUtils.GetLocationPointPoint(listInserted[0].Fi));
                                        }
                                        catch
                                        { }
                                        // On this path the temporary floor is not deleted here; it
                                        // stays attached to diffuserEd, which the manager
                                        // received.
                                        return vgManager.ShowChangeParametersForm("");
                                    }
                                }
                            }
                            else
                            {
                                // When nothing was placed, the message depends on how the chosen
                                // type is hosted. A hosting behaviour outside these cases shows no
                                // message.
                                FamilyHostingBehavior fhb = HostUtils.GetFamilyHostingBehavior(fs);
                                switch (fhb)
                                {
                                    case FamilyHostingBehavior.None:
                                        {
                                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoElementsInserted"), MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    case FamilyHostingBehavior.Wall:
                                        {
                                            // This text is fixed English, while the other messages
                                            // come from localization.
                                            MessageBoxUtilities.ShowMessage1("Can't insert wall based elements with this tool.", MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    case FamilyHostingBehavior.Floor:
                                        {
                                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoFloorFound"), MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    case FamilyHostingBehavior.Ceiling:
                                        {
                                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoCeilingFound"), MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    case FamilyHostingBehavior.Roof:
                                        {
                                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoRoofFound"), MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    case FamilyHostingBehavior.Face:
                                        {
                                            MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoElementsInserted"), MessageBoxIcon.Exclamation, true, false);
                                        } break;
                                    default:
                                        {

                                        } break;
                                }
                            }
                            // Reached when nothing was placed, when the first entry has no
                            // instance, or when the manager found no grid info. The temporary
                            // floor is deleted here so it does not stay in the model.
                            if (fl != null)
                            {
                                DocumentUtils.DeleteElement(fl);
                            }
                        }
                    }
                }
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// Creates a floor over the spatial element at the given elevation inside its own
        /// transaction, then hides that floor in the active view. Any exception is swallowed, and
        /// whatever fl holds at that moment is returned, which is null when creation itself failed.
        /// </summary>
        public static Floor CreteTmpFloor(SpatialElement spatialElement, double elevation)
        {
            Floor fl = null;
            try
            {
                // Creating and hiding the floor happen in one transaction and are committed
                // together.
                GlobalTransaction.StartTransaction();
                fl = SpecialGrid.CreateFloors(spatialElement, elevation);
                // Hiding is skipped if the floor is already hidden or the view does not allow
                // hiding it; in that case the floor stays visible.
                if (fl != null && !fl.IsHidden(fl.Document.ActiveView))
                {
                    if (fl.CanBeHidden(fl.Document.ActiveView))
                    {
                        // The list holds the floor's own id, so only this element is hidden in the
                        // view, not its whole category.
                        List<ElementId> categoriesToHide = new List<ElementId>();
                        categoriesToHide.Add(fl.Id);
                        fl.Document.ActiveView.HideElements(categoriesToHide);
                    }
                }
                GlobalTransaction.CommitTransaction();
            }
            catch
            {

            }
            return fl;
        }

        /// <summary>
        /// Reopens the parameter form for an existing group, starting from one of its instances
        /// taken from the selection or picked. The instance is refreshed first and may be replaced,
        /// so the rest of the method works on the returned instance. If the group was placed with a
        /// temporary floor, a new floor is created before the form opens. It returns Failed when
        /// there is no instance, no spatial element, or a spatial element without bounds.
        /// </summary>
        public static Result ManageHiddenGroup(UIApplication uiApp, string formCaption = "")
        {
            Document _doc = uiApp.ActiveUIDocument.Document;
            FamilyInstance fi = HiddenGroupUtilities.GetHiddenGroupElementFromSelectionOrPrompt(_doc, new HiddenGroupElementSelectionFilter());
            if (fi == null)
            {
                return Result.Failed;
            }

            // The returned instance replaces fi because refreshing can substitute a different
            // element. The view is then regenerated so later geometry reads see the refreshed
            // state.
            fi = UpdateRefreshBeforModifying(uiApp.ActiveUIDocument.Document, fi);
            DocumentRefreshUtils.RegenerateWithRefreshActiveView(uiApp.ActiveUIDocument.Document);

            try
            {
                // Reading the category id works as a check on the refreshed instance. If the
                // access throws, for example because the category is null, the command ends with
                // Succeeded and no form opens.
                int categoryId = fi.Category.Id.IntegerValue;
            }
            catch
            {
                return Result.Succeeded;
            }
            // The spatial element is derived from the instance itself, not from a separate
            // selection.
            SpatialElement relatedSpatialElement = ElementInfoCS.GetSpatialElement(fi, false);

            if (relatedSpatialElement != null)
            {
                if (!SpatialElementUtils.SpatialElementHasBounds(relatedSpatialElement))
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageVGmodifyNoBoundry"), MessageBoxIcon.Asterisk, true, false);
                    return Result.Failed;
                }
                DiffuserInsertManager diffuserEd = new DiffuserInsertManager();
                VirtualGridManager vgManager = new VirtualGridManager(fi, diffuserEd, relatedSpatialElement, true);
                if (vgManager.GridInfo != null)
                {
                    try
                    {
                        // The elevation is recomputed from where the instance sits now, so a group
                        // moved since insertion is edited at its current height.
                        vgManager.RecalculateDiffuserElevation(LocationUtils.GetLocationPointPoint(fi));
                        // The temporary floor is recreated at the recomputed elevation and given
                        // to the insert manager that the form uses. A failure in either step is
                        // ignored, and the form still opens.
                        if (vgManager.GridInfo.FaceBasedReplaceWithFloor)
                        {
                            Floor fl = CreteTmpFloor(relatedSpatialElement, vgManager.GridInfo.Diffuser_Elevation);
                            vgManager.InsertManager.TmpFloor = fl;
                        }
                    }
                    catch
                    { }
                    return vgManager.ShowChangeParametersForm(formCaption);
                }
                // Reached only when the manager found no grid info for the instance.
                return Result.Succeeded;
            }
            else
            {
                MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoSpaceFound"), MessageBoxIcon.Exclamation, true, false);
                return Result.Failed;
            }
        }

        /// <summary>
        /// Brings a grouped instance up to date before editing. It runs the manager's refresh and
        /// then its space-change check, and returns the instance to continue with, which can differ
        /// from the one passed. A null fi is returned unchanged, and any exception returns whatever
        /// fi holds at that moment. checkBinding is passed straight to RefreshVGridIfSpaceChanged.
        /// </summary>
        public static FamilyInstance UpdateRefreshBeforModifying(Document doc, FamilyInstance fi, bool checkBinding = true)
        {
            try
            {
                if (fi != null)
                {
                    // This manager is built with false and used only for the refresh; it is
                    // separate from the managers that open forms.
                    VirtualGridManager vgManager = new VirtualGridManager(false);
                    vgManager.InintAndUpdateRefreshBeforeModifying(doc, fi);
                    fi = vgManager.RefreshVGridIfSpaceChanged(doc, vgManager, checkBinding);
                }
            }
            catch
            { }
            return fi;
        }
        /// <summary>
        /// Reads the SpaceInfo string stored on the instance through the schema from VGridSchema.
        /// It returns an empty string when fi is null, when the schema or entity is missing or
        /// invalid, or when any call throws.
        /// </summary>
        public static string GetOriginalSpaceUID(FamilyInstance fi)
        {
            string originalSpaceUid = "";
            try
            {
                if (fi != null)
                {
                    Schema schema = VGridSchema.GetSchema();
                    if (schema != null)
                    {
                        Entity ent = fi.GetEntity(schema);
                        if (ent != null)
                        {
                            if (ent.IsValid())
                            {
                                originalSpaceUid = ent.Get<string>("SpaceInfo");
                            }
                        }
                    }

                }
            }
            catch
            { }
            return originalSpaceUid;
        }

        /// <summary>
        /// Performs the same read as GetOriginalSpaceUID but through the schema from
        /// GroupingSchema, so the two can return different values for one instance. It returns an
        /// empty string on the same conditions.
        /// </summary>
        public static string GetOriginalSpaceUID2(FamilyInstance fi)
        {
            string originalSpaceUid = "";
            try
            {
                if (fi != null)
                {
                    Schema schema = GroupingSchema.GetSchema();
                    if (schema != null)
                    {
                        Entity ent = fi.GetEntity(schema);
                        if (ent != null)
                        {
                            if (ent.IsValid())
                            {
                                originalSpaceUid = ent.Get<string>("SpaceInfo");
                            }
                        }
                    }

                }
            }
            catch
            { }
            return originalSpaceUid;
        }
        /// <summary>
        /// Turns stored integer ids into the instances that pass the hidden-group filter, keeping
        /// the order of groupIds. Ids of deleted elements, or of elements the filter rejects, are
        /// dropped, so the result can be shorter than the input. A null document, null list or
        /// empty list gives an empty list. An exception stops the loop and returns the instances
        /// collected so far.
        /// </summary>
        public static List<FamilyInstance> GetGroupElements(Document _doc, List<int> groupIds)
        {
            List<FamilyInstance> fams = new List<FamilyInstance>();
            try
            {
                if (_doc != null && groupIds != null && groupIds.Count > 0)
                {
                    ISelectionFilter selectionFilter = new HiddenGroupElementSelectionFilter();
                    foreach (int item in groupIds)
                    {
                        Element element = CollectorUtils.GetElement(_doc, item);
                        // An element that passes the filter but is not a FamilyInstance is still
                        // left out by the cast below.
                        if (selectionFilter.AllowElement(element))
                        {
                            FamilyInstance fa = element as FamilyInstance;
                            if (fa != null)
                            {
                                fams.Add(fa);
                            }
                        }
                    }
                }
            }
            catch
            {

            }
            return fams;
        }
        /// <summary>
        /// Selects the grouped instances that share a group and category with one picked instance
        /// and lie in its spatial element. Only one instance is taken, from the selection or a
        /// prompt. With none, the method returns Succeeded and leaves the selection alone. It
        /// returns Failed with a message when the instance has no spatial element.
        /// </summary>
        public static Result SelectHddenGroupElementsInSpatialElementsSameGroup(UIApplication uiApp)
        {
            Document _doc = uiApp.ActiveUIDocument.Document;
            ISelectionFilter selectionFilter = new HiddenGroupElementSelectionFilter();
            FamilyInstance fi = HiddenGroupUtilities.GetHiddenGroupElementFromSelectionOrPrompt(_doc, selectionFilter);

            List<FamilyInstance> fams = new List<FamilyInstance>();
            if (fi != null)
            {
                fams.Add(fi);
            }
            if (fams.Count > 0)
            {
                // The two queries pair each instance with its spatial element, drop instances
                // outside any spatial element, and keep the spatial element's UniqueId. Distinct
                // then leaves one id per spatial element, so with a single instance there is at
                // most one id.
                var query = from item in fams
                            select new
                            {
                                fi = item,
                                roomEl = ElementInfoCS.GetSpatialElement(item, false)
                            };

                var query2 = from a in query
                             where a.roomEl != null
                             select new
                             {
                                 fi = a.fi,
                                 roomEl = a.roomEl,
                                 uid = a.roomEl.UniqueId,
                             };
                IEnumerable<string> UIDs = query2.Select(a => a.uid).Distinct();
                List<SpatialElement> listOfSpatialElements = new List<SpatialElement>();
                foreach (string uid in UIDs)
                {
                    // Each spatial element is fetched again by its UniqueId; ids that no longer
                    // resolve to a SpatialElement are skipped.
                    SpatialElement space = CollectorUtils.GetElement(_doc, uid) as SpatialElement;
                    if (space != null)
                    {
                        listOfSpatialElements.Add(space);
                    }
                }
                // The selection is cleared before the spatial check, so it is emptied even when
                // the method then returns Failed.
                uiApp.ActiveUIDocument.Selection.Elements.Clear();
                if (listOfSpatialElements.Count > 0)
                {
                    // get related group UIDs selected object
                    List<string> idsGroup = RvtGroup.GetUniqueGroupsFromElements(fams);
                    // Get all other
                    List<FamilyInstance> subcomponentsOfListIds = VirtualGridSubcomponent.GetAllVGSubcomponentsInSpatialElements(listOfSpatialElements, idsGroup, new List<int>() { fams[0].Category.Id.IntegerValue }, selectionFilter);
                    // Merge selection
                    SelectionUtils.SelectElements(uiApp.ActiveUIDocument, subcomponentsOfListIds, true);
                }
                else
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoSpaceFound"), MessageBoxIcon.Exclamation, true, false);
                    return Result.Failed;
                }
            }
            return Result.Succeeded;
        }
        /// <summary>
        /// Works like the single-instance variant but starts from several picked family instances.
        /// It passes null instead of group ids, and its category list holds every category found
        /// among the picked instances. With no instances it returns Succeeded without touching the
        /// selection.
        /// </summary>
        public static Result SelectHddenGroupElementsInSpatialElements(UIApplication uiApp)
        {
            Document _doc = uiApp.ActiveUIDocument.Document;
            // A plain family instance filter is used for picking, and the same filter is later
            // passed on to limit the collected elements.
            ISelectionFilter selectionFilter = new TelveTor.ElementUtils.SelectionFilter.FamilyInstanceFilter();
            List<FamilyInstance> fams = HiddenGroupUtilities.GetHiddenGroupElementFromSelectionOrPromptMulti(_doc, selectionFilter);

            if (fams.Count > 0)
            {
                var query = from item in fams
                            select new
                            {
                                fi = item,
                                roomEl = ElementInfoCS.GetSpatialElement(item, false)
                            };

                var query2 = from a in query
                             where a.roomEl != null
                             select new
                             {
                                 fi = a.fi,
                                 roomEl = a.roomEl,
                                 uid = a.roomEl.UniqueId,
                             };
                // Distinct leaves one UniqueId per spatial element, however many picked instances
                // lie in it: four instances in two rooms give two ids.
                IEnumerable<string> UIDs = query2.Select(a => a.uid).Distinct();
                List<SpatialElement> listOfSpatialElements = new List<SpatialElement>();
                foreach (string uid in UIDs)
                {
                    SpatialElement space = CollectorUtils.GetElement(_doc, uid) as SpatialElement;
                    if (space != null)
                    {
                        listOfSpatialElements.Add(space);
                    }
                }
                // The selection is cleared before the spatial check, so it is emptied even when
                // the method then returns Failed.
                uiApp.ActiveUIDocument.Selection.Elements.Clear();
                if (listOfSpatialElements.Count > 0)
                {
                    // get related group UIDs selected object
                    List<string> idsGroup = null;
                    // Get all other

                    HashSet<int> ids = new HashSet<int>(fams.Where(item => item != null).Select(item => item.Category.Id.IntegerValue));
                    // The HashSet removes duplicate category ids, so three picked instances from
                    // two categories give a list of two ids.
                    List<FamilyInstance> subcomponentsOfListIds = VirtualGridSubcomponent.GetAllVGSubcomponentsInSpatialElements(listOfSpatialElements, idsGroup, ids.ToList(), selectionFilter);
                    // Merge selection
                    SelectionUtils.SelectElements(uiApp.ActiveUIDocument, subcomponentsOfListIds, true);
                }
                else
                {
                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoSpaceFound"), MessageBoxIcon.Exclamation, true, false);
                    return Result.Failed;
                }
            }
            return Result.Succeeded;
        }


        /// <summary>
        /// Wall-hosted counterpart of InsertHiddenGroup. The grid is computed against the picked
        /// wall and the wall end derived from the click point, and the instances are hosted on the
        /// wall instead of a temporary floor. The reference plane id from vgInfo is stored with the
        /// group ids, so UpdateAllVirtualGroups can delete the plane once the group is gone. Failed
        /// is returned for a missing or unbounded spatial element, a linked wall with a hosted
        /// type, or nothing placed; any exception ends with Succeeded.
        /// </summary>
        public static Result InsertVirtualGroupOnWall(UIApplication uiApp, string formCaption)
        {
            try
            {
                // MADE IMPORTANT CHANGE TO FAMILY OF VIRTUAL GRID CALCULATION COORDINATES BASED ON WALL NOT SPATIAL ELEMENT ANYMORE

                Document _doc = uiApp.ActiveUIDocument.Document;
                SpatialElement spatialElement = null;

                // TRY TO CATCH IF USER SELECTED SPACE FIRST
                Element selectedSpace = SelectionUtils.GetElementInSpace(uiApp.ActiveUIDocument);
                if (selectedSpace != null)
                {
                    spatialElement = ElementInfoCS.GetSpatialElement(selectedSpace, false);
                    if (spatialElement == null)
                    {
                        MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoSpaceFound"), MessageBoxIcon.Asterisk, true, false);
                        return Result.Failed;
                    }
                    if (!SpatialElementUtils.SpatialElementHasBounds(spatialElement))
                    {
                        MessageBoxUtilities.ShowMessage1(Localization.GetString("messageVGNoSpaceBoundary"), MessageBoxIcon.Asterisk, true, false);
                        return Result.Failed;
                    }

                    // clickPoint receives the picked position from whichever picking call supplies
                    // the wall, and that position decides the wall end below.
                    XYZ clickPoint = null;
                    Wall clickedWall = SelectionUtils.PromptUserToSelectInModel(uiApp.ActiveUIDocument, ObjectType.Element, new TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter(new BuiltInCategory[] { BuiltInCategory.OST_Walls }, false),
                        Localization.GetString("messageSelectWall"), ref clickPoint, true) as Wall;
                    if (clickedWall == null)
                    {
                        clickedWall = VGSelectionUtilities.PickWallByPoint(uiApp.ActiveUIDocument, LocationUtils.GetLocationPointPoint(spatialElement).Z, out clickPoint, "");
                    }

                    if (clickedWall != null)
                    {
                        uiApp.ActiveUIDocument.Selection.Elements.Clear();
                        List<int> catId = new List<int>();
                        HashSet<ElementId> filteredCategories = new HashSet<ElementId>();
                        HashSet<BuiltInCategory> filteredCategoriesEx = new HashSet<BuiltInCategory>();

                        CategoryBrowserForm.FillCategories(uiApp.ActiveUIDocument.Document, ref filteredCategories, filteredCategoriesEx, catId);
                        FamilySymbol fs = FamilySymbolSelectionUtils.PromptToSelectFamilySymbol(uiApp, formCaption,
                            ElementFilterUtils.FilterOutByFamilyHostingBehaviour(filteredCategories, _doc, new List<FamilyHostingBehavior>() { FamilyHostingBehavior.Wall, FamilyHostingBehavior.Face, FamilyHostingBehavior.None }));

                        if (fs != null)
                        {
                            VirtualGrid.VirtualGrid virtualGrid = new VirtualGrid.VirtualGrid(_doc, spatialElement, clickedWall, fs);
                            virtualGrid.wallEnd = BID.WallJoins.Enums.WallEndType.Start;
                            virtualGrid.WallBased = true;

                            // The wall end comes from the click position on the wall, so picking
                            // at a different spot along the wall can change which end the grid
                            // starts from.
                            virtualGrid.wallEnd = WallUtilities.GetWallEndFromClickedPoint(clickedWall, clickPoint);
                            // vgInfo is built in wall mode and given the same wall end before the
                            // wall-specific rectangle method runs, so that step sees the chosen
                            // end.
                            VirtualGridInfo vgInfo = new VirtualGridInfo(clickedWall, true);
                            vgInfo.WallEnd = virtualGrid.wallEnd;
                            virtualGrid.CalculateBoundingRectangleWall(_doc, vgInfo);
                            virtualGrid.SetInfo(vgInfo);
                            virtualGrid.RecalculateDiffuserElevation(vgInfo.Origin);
                            vgInfo.Diffuser_Elevation = virtualGrid.Diffuser_Elevation;

                            {
                                XYZ[,] refCoords = virtualGrid.CalculateCoordinates(true);

                                // Diffuser insert delegate manager
                                DiffuserInsertManager diffuserEd = new DiffuserInsertManager();
                                // Instead of a temporary floor, the insert manager gets the wall
                                // as its host and the direction from the wall toward the spatial
                                // element.
                                diffuserEd.WallBased = true;
                                diffuserEd.Host = clickedWall;
                                diffuserEd.VectorToSpace = virtualGrid.GetVectorFromWallToSpatialElement();
                                FamilyHostingBehavior fhb = HostUtils.GetFamilyHostingBehavior(fs);

                                // A differing PathName means the wall belongs to a linked
                                // document. Placing a hosted type there is refused, while a type
                                // with no hosting behaviour goes ahead.
                                if (_doc.PathName != clickedWall.Document.PathName && fhb != FamilyHostingBehavior.None)
                                {
                                    MessageBoxUtilities.ShowMessage1("Can't insert elements on linked wall.\nThis is an Autodesk bug in Revit 2013.\nTo insert elements on linked wall please use 2012 version of Revit and this tool, or wait for bugfix from Autodesk.", MessageBoxIcon.Information, true, false);
                                    return Result.Failed;
                                }
                                try
                                {
                                    // The level lookup adds the diffuser elevation to the space's
                                    // level elevation, as in the floor-based insertion; with no
                                    // level found, null is passed.
                                    Level levelN = null;
                                    Level level = LevelUtils.GetLevel(spatialElement);
                                    if (level != null)
                                    {
                                        levelN = LevelUtils.GetLevelByElevation(level.Elevation + virtualGrid.Diffuser_Elevation, true, _doc);
                                    }

                                    List<InsertedElement> listInserted = SpecialGrid.PlaceOnCoords(diffuserEd, _doc, refCoords, fs, spatialElement, levelN);
                                    if (listInserted.Count > 0)
                                    {
                                        // The elevation is recomputed from the first instance
                                        // actually placed, before grouping, so the info stored
                                        // with the group matches the placed height.
                                        virtualGrid.RecalculateDiffuserElevation(LocationUtils.GetLocationPointPoint(listInserted[0].Fi));
                                        vgInfo.Diffuser_Elevation = virtualGrid.Diffuser_Elevation;

                                        string groupNameUid = Guid.NewGuid().ToString();
                                        // No extend info is passed here, unlike the floor-based
                                        // insertion.
                                        RvtGroup.MakeGroupSubcomponents(listInserted, groupNameUid, vgInfo, spatialElement, null, null);
                                        GroupProjectInfoPersistence pip = GroupProjectInfoPersistence.Init(_doc, true);
                                        // The reference plane id is saved alongside the member ids
                                        // under the group GUID.
                                        pip.SetGroupIds(groupNameUid, InsertedElement.ToElementIds(listInserted), vgInfo.ReferencePlaneId);
                                        pip.Serialize();
                                        if (listInserted[0].Fi != null)
                                        {

                                            VirtualGridManager vgManager = new VirtualGridManager(listInserted[0].Fi, diffuserEd, spatialElement, true);
                                            if (vgManager.GridInfo != null)
                                            {
                                                try
                                                {
                                                    vgManager.RecalculateDiffuserElevation(LocationUtils.GetLocationPointPoint(listInserted[0].Fi));
                                                }
                                                catch
                                                { }
                                                return vgManager.ShowChangeParametersForm();
                                            }
                                            else
                                            {
                                                // Cancelled is returned when the manager finds no
                                                // grid info for the first instance.
                                                return Result.Cancelled;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        switch (fhb)
                                        {
                                            case FamilyHostingBehavior.None:
                                                {
                                                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoElementsInserted"), MessageBoxIcon.Exclamation, true, false);
                                                }
                                                break;
                                            // Nothing is shown for wall-hosted types; the command
                                            // still ends with Failed below.
                                            case FamilyHostingBehavior.Wall:
                                                {
                                                }
                                                break;
                                            case FamilyHostingBehavior.Floor:
                                                {
                                                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoFloorFound"), MessageBoxIcon.Exclamation, true, false);
                                                }
                                                break;
                                            case FamilyHostingBehavior.Ceiling:
                                                {
                                                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoCeilingFound"), MessageBoxIcon.Exclamation, true, false);
                                                }
                                                break;
                                            case FamilyHostingBehavior.Roof:
                                                {
                                                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoRoofFound"), MessageBoxIcon.Exclamation, true, false);
                                                }
                                                break;
                                            case FamilyHostingBehavior.Face:
                                                {
                                                    MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoElementsInserted"), MessageBoxIcon.Exclamation, true, false);
                                                }
                                                break;
                                            default:
                                                {

                                                }
                                                break;
                                        }

                                        return Result.Failed;
                                    }
                                }
                                catch
                                {

                                }
                            }
                        }
                    }
                }
            }
            catch
            {

            }
            return Result.Succeeded;
        }
        /// <summary>
        /// Walks every group stored in project storage, keyed by group GUID, each with its member
        /// ids and reference plane id. Each group is refreshed once, through its first member that
        /// still exists and passes the hidden-group filter. If no member qualifies, the group's
        /// reference plane is deleted. A progress window advances one step per group, and errors in
        /// one group are skipped so the rest still run. A missing or empty store shows a message
        /// instead.
        /// </summary>
        public static Result UpdateAllVirtualGroups(UIApplication uiApp, String progressMessage)
        {
            try
            {

                if (uiApp != null)
                {
                    Document _doc = uiApp.ActiveUIDocument.Document;
                    GroupProjectInfoPersistence gIds = GroupProjectInfoPersistence.Init(_doc, true);
                    Dictionary<string, Tuple<List<int>, int>> coll = gIds.GetAllGroups();
                    HiddenGroupElementSelectionFilter selFilter = new HiddenGroupElementSelectionFilter();
                    if (coll != null && coll.Count > 0)
                    {
                        Tallenex.Gui.Forms.Progress.Show(progressMessage, true);
                        Tallenex.Gui.Forms.Progress.ProgressInit(coll.Count);
                        foreach (KeyValuePair<string, Tuple<List<int>, int>> item in coll)
                        {
                            try
                            {
                                int cnt = 0;
                                // Only one member per group is refreshed, because the loop stops
                                // after the first successful refresh. cnt counts the members
                                // passed over before that, so it reaches the member count only
                                // when none qualified. For ids 5, 8 and 9 where only 8 qualifies,
                                // cnt is 1 at the break. A member whose refresh throws is skipped
                                // without being counted.
                                foreach (var child in item.Value.Item1)
                                {
                                    Element el = CollectorUtils.GetElement(_doc, child);
                                    if (el != null && selFilter.AllowElement(el))
                                    {
                                        try
                                        {
                                            UpdateRefreshBeforModifying(uiApp.ActiveUIDocument.Document, el as FamilyInstance);
                                            break;
                                        }
                                        catch
                                        { continue; }
                                    }
                                    cnt++;
                                }
                                try
                                {
                                    // The plane is deleted only when every member was passed over
                                    // and a real plane id was stored, meaning one that differs
                                    // from the invalid id's integer value.
                                    if (cnt == item.Value.Item1.Count && item.Value.Item2 != ElementId.InvalidElementId.IntegerValue)
                                    {
                                        try
                                        {
                                            Element elRefPlane = CollectorUtils.GetElement(_doc, item.Value.Item2);
                                            // Only a ReferencePlane is deleted, so an id that now
                                            // belongs to some other kind of element is left in
                                            // place.
                                            if (elRefPlane is ReferencePlane)
                                            {
                                                DocumentUtils.DeleteElement(elRefPlane);
                                            }
                                        }
                                        catch { }
                                    }
                                }
                                catch { }
                            }
                            catch
                            {
                            }
                            // The progress step advances after every group, including one whose
                            // processing threw.
                            Tallenex.Gui.Forms.Progress.ProgressNext();
                        }
                        Tallenex.Gui.Forms.Progress.Hide();
                    }
                    else
                    {
                        MessageBoxUtilities.ShowMessage1(Localization.GetString("messageNoVirtualGroupsInProject"), MessageBoxIcon.Asterisk, true, false);
                    }
                }
            }
            catch { }
            return Result.Succeeded;
        }

        /// <summary>
        /// Treats a family as the origin family when its family document has a parameter named
        /// Wall. The family is opened with EditFamily, scanned, and closed without saving in the
        /// finally block. A null family, a document that is not a family document, or any exception
        /// gives false.
        /// </summary>
        public static bool IsValidOriginFamily(Family family)
        {
            bool valid = false;
            try
            {
                if (family != null)
                {
                    Document famDoc = family.Document.EditFamily(family);
                    try
                    {
                        if (famDoc != null && famDoc.IsFamilyDocument)
                        {
                            // IF FIND Wall PARAMETER, IT'S VALID FAMILY
                            foreach (FamilyParameter item in famDoc.FamilyManager.Parameters)
                            {
                                if (item != null)
                                {
                                    if (item.Definition.Name == "Wall")
                                    {
                                        valid = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        famDoc.Close(false);
                    }
                }
            }
            catch
            {

            }
            return valid;
        }
    }
}
