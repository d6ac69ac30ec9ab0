/*
 * Keeps sets of Revit family instances organised as groups laid out on an X/Y grid, using two
 * extensible-storage schemas: a grouping schema that holds a group name and a serialized grid
 * index, and a virtual-grid schema that holds a group ID, grid index and space reference.
 * UpdateGroupElementsXYAuto is the main entry point. It compares the current members with the
 * wanted count, then adds missing cells or deletes surplus or orphaned ones. It then copies type
 * and parameters from a reference instance, writes the chosen schema fields back onto every member
 * and records the member IDs through GroupProjectInfoPersistence. The remaining public methods
 * read membership and grid indices back from storage or collect members near a spatial element.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.ExtensibleStorageUtils;
using TelveTor.Geometry;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI.Selection;

namespace ZenneNia.Extentions.InsertElements.Grouping
{
    /// <summary>
    /// Static helpers only; grid indices on members are 1-based, so cell (XIndex, YIndex) maps to
    /// coords[XIndex - 1, YIndex - 1], and -1 marks an element with no index.
    /// </summary>
    public class RvtGroup
    {
        // ######################################################################################
        // ### Field ############################################################################
        // ######################################################################################

        public const string invalidGroup = "-INVALID_GROUP-";

        // ######################################################################################
        // ### Methods ##########################################################################
        // ######################################################################################

        public static bool IsElementBelongingToAnyGroup(Element el)
        { 
            // The virtual-grid ID is checked first and the grouping-schema name only as a
            // fallback, so an element carrying either kind of membership counts as grouped.
            if (GetGroupID(el) != "--INVALID--")
                return true;
            else if (GetGroup(el) != invalidGroup)
                return true;
            else
                return false; 
            
        }

        /// <summary>
        /// Reads the "GroupID" string from the virtual-grid schema entity and returns "--INVALID--"
        /// when the schema isn't available, the element has no valid entity, or reading the field
        /// throws.
        /// </summary>
        public static string GetGroupID(Element groupElement)
        {
            string groupID = "--INVALID--";

            Schema schema = VirtualGrid.Schemas.VGridSchema.GetSchema();
            if (schema == null)
                return groupID;

            Entity e = groupElement.GetEntity(schema);
            if (e.IsValid())
            {
                try
                {
                    // Field access is wrapped because an entity of this schema may not expose the
                    // field; any exception leaves the sentinel in place.
                    groupID = e.Get<string>("GroupID");
                }
                catch { }
            }

            return groupID;
        }

        /// <summary>
        /// Reads "GroupName" from the grouping schema returned by GetSchema; unlike GetGroupID this
        /// read has no exception handling, so only a missing schema or invalid entity produce the
        /// invalidGroup sentinel.
        /// </summary>
        public static string GetGroup(Element el)
        {
            Schema asGroupingSchema = GetSchema();
            if (asGroupingSchema != null)
            {
                Entity en = el.GetEntity(asGroupingSchema);
                if (en.IsValid())
                {
                    string groupStr = en.Get<string>(asGroupingSchema.GetField("GroupName"));
                    return groupStr;
                }
            }
            return invalidGroup;
        }

        /// <summary>
        /// Builds a list of distinct group keys in first-seen order, preferring each element's
        /// virtual-grid ID and falling back to its grouping-schema name, so IDs and names can end
        /// up mixed in one list. For example, A with ID "g1", B with only name "n1" and C with ID
        /// "g1" yield ["g1", "n1"]. Elements with neither are skipped, and a null input gives an
        /// empty list.
        /// </summary>
        public static List<string> GetUniqueGroupsFromElements(List<FamilyInstance> vgSubcomponents)
        {
            List<string> vGroupings = new List<string>();

            if (vgSubcomponents != null)
            {
                foreach (FamilyInstance vgNested in vgSubcomponents)
                {
                    // From nested elements
                    string groupID = GetGroupID(vgNested);
                    if (groupID != "--INVALID--")
                    {
                        // Linear duplicate check keeps the result unique without changing
                        // insertion order.
                        if (!vGroupings.Any(x => x == groupID))
                            vGroupings.Add(groupID);
                    }
                    else
                    {
                        // From X,Y virtualgrid reference
                        groupID = GetGroup(vgNested);
                        if (GetGroup(vgNested) != invalidGroup)
                        {
                            if (!vGroupings.Any(x => x == groupID))
                                vGroupings.Add(groupID);
                        }
                    }
                }
            }

            return vGroupings;
        }

        /// <summary>
        /// Brings an existing group to nrOfItems members laid on the coords grid, then re-syncs and
        /// re-tags them. Worked case: 4 current members and nrOfItems 6 give diff 2, so two cells
        /// are added; 6 members and nrOfItems 4 give diff -2, so up to two are removed. fi is
        /// passed by ref because the add and remove steps may switch the reference instance to
        /// another member when the current one is deleted, and the caller sees that new instance.
        /// </summary>
        public static List<InsertedElement> UpdateGroupElementsXYAuto(IElementInsertion insertManager,
            ref FamilyInstance fi, List<InsertedElement> groupElements, int nrOfItems, 
            XYZ[,] coords, Document doc, string bindsToGroup, Level l = null, bool ungroupElements = false,
            bool createHiddenGroup = true, bool diffusers = false, IVirtualGridManager vgManager = null, bool createVGGroup = false)
        {
            int elementCount = groupElements.Count;

            int elementsToAdd = 0;
            int elementsToDelete = 0;

            int diff = nrOfItems - elementCount;

            if (diff > 0)
            {
                elementsToAdd = diff;
            }
            else if (diff < 0)
            {
                elementsToDelete = Math.Abs(diff);
            }

            // In every branch the type and parameters are copied from fi after the membership
            // change, so newly placed elements inherit the reference instance's settings and the
            // copy uses the possibly reassigned fi.
            if (diff == 0)
            {
                UpdateFamilySymbolIfNeededXY(fi, groupElements);
                UpdateGroupParametersXY(fi, groupElements);
            }
            else if (elementsToAdd != 0)
            {
                AddElementsToGroupXY(insertManager, ref fi, elementsToAdd, ref groupElements, coords, doc, l);
                UpdateFamilySymbolIfNeededXY(fi, groupElements);
                UpdateGroupParametersXY(fi, groupElements);
            }
            else if (elementsToDelete != 0)
            {
                RemoveElementsFromGroupXYAuto(ref fi, elementsToDelete, ref groupElements, coords);
                UpdateFamilySymbolIfNeededXY(fi, groupElements);
                UpdateGroupParametersXY(fi, groupElements);
            }

            string groupID = "";

            // The hidden grouping-schema group reuses the first member's existing GroupName when
            // it has one; otherwise it passes an empty name, which makes MakeGroupXY generate a
            // fresh GUID. Reading the first member is guarded, so an empty list just leaves the
            // name empty.
            if (!ungroupElements && createHiddenGroup)
            {
                var bind = new VirtualGrid.Binding.GroupToGroupBinding(VirtualGrid.Binding.GroupToGroupBindingType.ObjectToPalceHolder, bindsToGroup);
                try
                {
                    groupID = GetGroup(groupElements[0].Fi);
                    if (groupID == invalidGroup)
                        groupID = "";
                }
                catch { }
                MakeGroupXY(groupElements, fi.GetSpatialElement(), "",  bind, groupID, vgManager);
            }

            // groupID is overwritten here with the first member's virtual-grid ID; if that read
            // throws, the value from the hidden-group step above is kept. Subcomponent tagging
            // needs vgManager for its grid and extend info, so without a manager nothing is
            // written.
            if (createVGGroup)
            {
                var bind = new VirtualGrid.Binding.GroupToGroupBinding(VirtualGrid.Binding.GroupToGroupBindingType.PlaceHolderToObject, bindsToGroup);
                try
                {
                    groupID = GetGroupID(groupElements[0].Fi);
                }
                catch { }
                if (vgManager != null)
                {
                    MakeGroupSubcomponents(groupElements, groupID, vgManager.GridInfo, fi.GetSpatialElement(), bind, vgManager.ExtendedInfo);
                }

            }

            // Persistence keys the member IDs by the virtual-grid ID for ordinary elements and by
            // the grouping-schema name for diffusers. groupElements[0] is read without a guard
            // here, so the list must hold at least one element at this point.
            if (!diffusers)
            {
                GroupProjectInfoPersistence groupPrInfPers = GroupProjectInfoPersistence.Init(doc, true);
                groupPrInfPers.SetGroupIds(GetGroupID(groupElements[0].Fi), InsertedElement.ToElementIds(groupElements));
                groupPrInfPers.Serialize(false);
            }
            else
            {
                GroupProjectInfoPersistence diffProjInfPers = GroupProjectInfoPersistence.Init(doc, true);
                diffProjInfPers.SetGroupIds(GetGroup(groupElements[0].Fi), InsertedElement.ToElementIds(groupElements));
                diffProjInfPers.Serialize(false);
            }

            return groupElements;
        }

        /// <summary>
        /// Deletes up to elementsToDelete members, walking the list backwards so RemoveAt never
        /// shifts an index not yet visited. A member is removed when its indices fall outside
        /// coords or when its coords cell is null. Members without indices (-1) are never touched.
        /// The counter is shared by both passes, and the method returns or breaks as soon as it
        /// reaches the target.
        /// </summary>
        private static void RemoveElementsFromGroupXYAuto(ref FamilyInstance fi, int elementsToDelete, ref List<InsertedElement> groupElements, XYZ[,] coords)
        {
            int counter = 0;
            // Remove all excess items that is beyond coords array
            int maxCoordsCountX = coords.GetLength(0);
            int maxCoordsCountY = coords.GetLength(1);

            for (int i = groupElements.Count - 1; i >= 0; i--)
            {
                InsertedElement ie = groupElements[i];
                if (ie != null)
                {
                    if (ie.XIndex != -1 && ie.YIndex != -1)
                    {
                        // Worked case: with coords sized 3 by 2, a member at (4, 1) exceeds the X
                        // length and is deleted, while (3, 2) reads coords[2, 1] in the branch
                        // below.
                        if (ie.XIndex > maxCoordsCountX || ie.YIndex > maxCoordsCountY)
                        {
                            // Handle fi
                            if (fi.Id == groupElements[i].Fi.Id)
                            {
                                if (groupElements.Count > 0)
                                {
                                    if (groupElements[0].Fi.Id != fi.Id)
                                    {
                                        fi = groupElements[0].Fi;
                                    }
                                    else
                                    {
                                        if (groupElements.Count > 1)
                                        {
                                            fi = groupElements[1].Fi;
                                        }
                                    }
                                }
                            }

                            // Deletion happens only when the element isn't fi, so the reference
                            // instance is never deleted while it is still the reference.
                            if (fi.Id != groupElements[i].Fi.Id)
                            {
                                groupElements[i].Fi.Document.DeleteElement( groupElements[i].Fi);

                                groupElements.RemoveAt(i);

                                if (++counter == elementsToDelete)
                                    return;
                            }
                        }
                        else
                        {
                            // Indices are 1-based, hence the -1 when reading the cell; a null cell
                            // means the grid no longer has a position there.
                            XYZ p = coords[ie.XIndex - 1, ie.YIndex - 1];
                            if (p == null)
                            {
                                // Handle fi
                                if (fi.Id == groupElements[i].Fi.Id)
                                {
                                    if (groupElements.Count > 0)
                                    {
                                        if (groupElements[0].Fi.Id != fi.Id)
                                        {
                                            fi = groupElements[0].Fi;
                                        }
                                        else
                                        {
                                            if (groupElements.Count > 1)
                                            {
                                                fi = groupElements[1].Fi;
                                            }
                                        }
                                    }
                                }

                                if (fi.Id != groupElements[i].Fi.Id)
                                {
                                    groupElements[i].Fi.Document.DeleteElement( groupElements[i].Fi);

                                    groupElements.RemoveAt(i);

                                    if (++counter == elementsToDelete)
                                        return;
                                }
                            }
                        }
                    }
                }
            }

            // Second pass removes remaining members whose cell is null, excluding the reference
            // instance; it runs under a try block so an index that lands outside the array is
            // logged through DebugUtils instead of propagating.
            try
            {
                for (int i = groupElements.Count - 1; i >= 0; i--)
                {
                    InsertedElement ie = groupElements[i];
                    if (ie != null)
                    {
                        if (ie.XIndex != -1 && ie.YIndex != -1)
                        {
                            if (ie.XIndex <= maxCoordsCountX || ie.YIndex <= maxCoordsCountY)
                            {
                                if (fi.Id != groupElements[i].Fi.Id)
                                {
                                    // Handle Orphan elements
                                    XYZ p = coords[ie.XIndex - 1, ie.YIndex - 1];
                                    if (p == null)
                                    {
                                        groupElements[i].Fi.Document.DeleteElement( groupElements[i].Fi);

                                        groupElements.RemoveAt(i);

                                        if (++counter == elementsToDelete)
                                            break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex0)
            {
                DebugUtils.WriteLine("private static void RemoveElementsFromGroupXYAuto(FamilyInstance fi, int elementsToDelete, ref List<InsertedElement> groupElements, XYZ[,] coords)",ex0);
            }
        }

        /// <summary>
        /// Fills every grid cell that has a non-null coordinate and no member yet, storing 1-based
        /// indices, so it may place more elements than elementsToAdd. Cells that are occupied but
        /// whose coordinate is now null get their member deleted. Afterwards, if more were added
        /// than asked, members whose indices exceed the coords dimensions are trimmed. fi is
        /// reassigned whenever the reference instance is deleted.
        /// </summary>
        private static void AddElementsToGroupXY(IElementInsertion insertManager, ref FamilyInstance fi, int elementsToAdd, ref List<InsertedElement> groupElements,
            XYZ[,] coords, Document doc, Level l = null)
        {
            var spatialEl = fi.GetSpatialElement();  
            // Place new
            Outline outline = null;
                // The spatial element's model bounding box (null view) becomes the outline passed
                // to the floor, ceiling and roof insert calls and used to size the ceiling search
                // for face-hosted families; it stays null when fi has no spatial element or no
                // box.
                if (spatialEl != null)
                {
                    BoundingBoxXYZ bb = spatialEl.get_BoundingBox(null);
                    if (bb != null)
                    {
                        outline = bb.GetOutline();
                    }
                }

            // The hosting behaviour of fi's type picks the insert routine below; a behaviour not
            // handled by the switch places nothing for that cell.
            var fhb = HostUtils.GetFamilyHostingBehavior(fi.Symbol);
           
            int totalAdded = 0;
            for (int x = 0; x < coords.GetLength(0); x++)
            {
                for (int y = 0; y < coords.GetLength(1); y++)
                {
                    // A cell counts as occupied when any member already has these 1-based indices;
                    // the lambda runs immediately, so capturing the loop variables is fine.
                    if (!groupElements.Any(x0 => (x0.XIndex == x + 1) && (x0.YIndex == y + 1)))
                    {
                        if (coords[x, y] != null)
                        {
                            List<InsertedElement> newGroupElements = new List<InsertedElement>();
                            // xyz0 sits one unit below the target point and is passed alongside
                            // the exact point to the hosted insert routines; the unhosted case
                            // rebuilds it at the exact point.
                            XYZ xyz0 = new XYZ(coords[x, y].X, coords[x, y].Y, coords[x, y].Z - 1);

                            switch (fhb)
                            {
                                case FamilyHostingBehavior.None:
                                    {

                                        Level hLevel = null;
                                        if (spatialEl != null)
                                            hLevel = spatialEl.GetLevel();

                                        xyz0 = new XYZ(coords[x, y].X, coords[x, y].Y, coords[x, y].Z);
                                        InsertedElement insertEl = insertManager.AddNoneSingle(doc, xyz0, fi.Symbol, x + 1, y + 1, hLevel);
                                        if (insertEl != null)
                                        {
                                            newGroupElements.Add(insertEl);
                                        }
                                        break;
                                    }
                                case FamilyHostingBehavior.Wall:
                                    {
                                        // NOT GUARANTED THAT WALL IN TIHS POSITION
                                        if (insertManager.WallBased)
                                        {
                                            var bbMidPoint = spatialEl.GetBoundingBoxMidPoint();
                                            insertManager.AddWallSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1, insertManager.Host as Wall, bbMidPoint, l, null);
                                        }

                                        break;
                                    }
                                case FamilyHostingBehavior.Floor:
                                    {
                                        insertManager.AddFloorSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1, l, outline);
                                        break;
                                    }
                                case FamilyHostingBehavior.Ceiling:
                                    {
                                        insertManager.AddCeilingSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1, l, outline);
                                        break;
                                    }
                                case FamilyHostingBehavior.Roof:
                                    {
                                        insertManager.AddRoofSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1, l, outline);
                                        break;
                                    }
                                case FamilyHostingBehavior.Face:
                                    {
                                        // For face-hosted families on a non-wall manager,
                                        // candidate hosts are ceilings found from xyz0 upward. The
                                        // search height defaults to 2, or reaches one unit past
                                        // the room's top: with outline top Z 10 and coords Z 8,
                                        // xyz0.Z is 7, so the height is 10 - 7 + 1 = 4.
                                        if (!insertManager.WallBased)
                                        {
                                            double searchHeight = 2;
                                            if (outline != null)
                                            {
                                                searchHeight = outline.MaximumPoint.Z - xyz0.Z;
                                                searchHeight = searchHeight + 1;
                                            }

                                          FilteredElementCollector collectorByPoint =  doc.GetFilteredElementCollectorByPoint(xyz0, searchHeight);
                                            collectorByPoint =  collectorByPoint.OfCategory(BuiltInCategory.OST_Ceilings)
                                                .WhereElementIsNotElementType();

                                            insertManager.AddFaceSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1, l, collectorByPoint);
                                        }
                                        else
                                        {
                                            var bbMidPoint = spatialEl.GetBoundingBoxMidPoint();
                                            insertManager.AddWallSingle(doc, fi.Symbol, newGroupElements, true, doc, coords[x, y], xyz0, x + 1, y + 1,insertManager.Host as Wall, bbMidPoint, l, null);
                                        }

                                        break;
                                    }
                            }

                            // Each insert call appends to its own temporary list, so the count
                            // reflects what was actually placed; a call that places nothing adds
                            // 0.
                            totalAdded += newGroupElements.Count;
                            groupElements.AddRange(newGroupElements);
                        }
                    }
                    else
                    {
                        // An occupied cell whose coordinate has become null holds an orphan, which
                        // is deleted here; failures, such as no match, are swallowed so one bad
                        // cell doesn't stop the fill.
                        if (coords[x,y] == null)
                        {
                            // Delete orphan elements
                            try
                            {
                                FamilyInstance fi1 = groupElements.Find((InsertedElement x1) => { return (x1.XIndex == x + 1) && (x1.YIndex == y + 1); }).Fi;
                                int index = -1;
                                // The list index is found again by element Id, searching from the
                                // end, because Find returned the member but RemoveAt needs its
                                // position.
                                for (int i = groupElements.Count - 1; i >= 0; i--)
                                {
                                    if (groupElements[i].Fi.Id == fi1.Id)
                                    {
                                        index = i;
                                        break;
                                    }
                                }

                                if (index != -1)
                                {
                                    // Hande delete fi
                                    if (fi1.Id == fi.Id)
                                    {
                                        // If the orphan is the reference instance, fi moves to the
                                        // first member, or to the second when the orphan itself is
                                        // first; the orphan is deleted either way.
                                        if (index != 0)
                                        {
                                            fi = groupElements[0].Fi;
                                        }
                                        else if (groupElements.Count > 1)
                                        {
                                            fi = groupElements[1].Fi;
                                        }
                                    }

                                    doc.DeleteElement(fi1);
                                    groupElements.RemoveAt(index);
                                }
                            }
                            catch {  }
                        }

                    }
                }
            }

            // Trim step: only members whose indices lie beyond the coords dimensions are removed,
            // walking backwards. A deleted reference instance hands over to the previous member,
            // or to the second when it sat at index 0.
            if (totalAdded > elementsToAdd)
            {
                // Remove the last totalAdded - elementsToAdd
                int maxCoordsCountX = coords.GetLength(0);
                int maxCoordsCountY = coords.GetLength(1);
                for (int i = groupElements.Count - 1; i >= 0; i--)
                {
                    if ((groupElements[i].XIndex > maxCoordsCountX) || (groupElements[i].YIndex > maxCoordsCountY))
                    {
                        // Handle delete fi
                        if (groupElements[i].Fi.Id == fi.Id)
                        {
                            if (i != 0)
                            {
                                fi = groupElements[i - 1].Fi;
                            }
                            else if (groupElements.Count > 1)
                            {
                                fi = groupElements[1].Fi;
                            }
                        }

                        doc.DeleteElement(groupElements[i].Fi);
                        groupElements.RemoveAt(i);
                    }
                }
            }
        }

        /// <summary>
        /// Gives every member whose type differs from fi's the same type as fi. Each change is
        /// wrapped in its own GlobalTransaction start/commit pair, and a failed ChangeTypeId is
        /// ignored while the commit still runs. Members already of that type cause no transaction.
        /// </summary>
        public static void UpdateFamilySymbolIfNeededXY(FamilyInstance fi, IEnumerable<InsertedElement> groupElements)
        {
            foreach (InsertedElement fi2 in groupElements)
            {
                if (fi2.Fi.Symbol.Id != fi.Symbol.Id)
                {
                    GlobalTransaction.StartTransaction();
                    try
                    {
                        fi2.Fi.ChangeTypeId(fi.Symbol.Id);
                    }
                    catch { }
                    GlobalTransaction.CommitTransaction();
                }
            }
        }

        /// <summary>
        /// Same type synchronisation as UpdateFamilySymbolIfNeededXY but over plain FamilyInstance
        /// lists.
        /// </summary>
        public static void UpdateFamilySymbolIfNeeded(FamilyInstance fi, List<FamilyInstance> groupElements)
        {
            foreach (FamilyInstance fi2 in groupElements)
            {
                // Symbols the same ?
                if (fi2.Symbol.Id != fi.Symbol.Id)
                {
                    GlobalTransaction.StartTransaction();
                    try
                    {
                        fi2.ChangeTypeId(fi.Symbol.Id);
                    }
                    catch { }
                    GlobalTransaction.CommitTransaction();
                }
            }
        }

        /// <summary>
        /// Snapshots fi's parameters once and restores that snapshot onto each member, fi included
        /// if it is in the list. It then copies fi's extensible-storage entities onto all members.
        /// Any failure in the storage copy is swallowed, so parameter syncing still takes effect.
        /// </summary>
        public static void UpdateGroupParametersXY(FamilyInstance fi, List<InsertedElement> groupElements)
        {
            List<ParameterInformation> piL = ParameterInformation.SaveParameters(fi);
            foreach (InsertedElement fi2 in groupElements)
            {
                ParameterInformation.RestoreParameters(fi2.Fi, piL);
            }

            try
            {
                // Copy extensible storages if any
                List<Entity> allEntities = fi.GetAllEntities();
                List<FamilyInstance> fiGInf = InsertedElement.ToFamilyInstances(groupElements); 
                List<Entity> entityListGInf = allEntities;
                // The second filter value is the same GUID GetSchema uses for the grouping schema;
                // both values go to EntityUtils.SetEntities, which decides how they restrict the
                // copied entities.
                List<string> filterValues = new List<string>
                {
                    "580F22B8-8B8D-4C39-B7D4-88547D14CA57",
                "AC2D1A6E-012E-487D-A751-B81D63F92ADC"
            };

            EntityUtils.SetEntities(fiGInf, entityListGInf, filterValues);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Parameter-only variant for plain instances; no extensible-storage entities are copied.
        /// </summary>
        public static void UpdateGroupParameters(FamilyInstance fi, List<FamilyInstance> groupElements)
        {
            List<ParameterInformation> piL = ParameterInformation.SaveParameters(fi);
            foreach (FamilyInstance fi2 in groupElements)
            {
                ParameterInformation.RestoreParameters(fi2, piL);
            }
        }

        /// <summary>
        /// Wraps each instance whose grouping-schema entity yields valid X and Y indices, with its
        /// location point; instances without valid indices are left out, so the result can be
        /// shorter than the input.
        /// </summary>
        public static List<InsertedElement> GetGroupElementsXY(List<FamilyInstance> groupElements)
        {
            List<InsertedElement> allGroupInserted = new List<InsertedElement>();

            int x0;
            int y0 = -1;
            foreach (FamilyInstance fi in groupElements)
            {
                if (GetXYIndex(fi, out x0, out y0))
                {
                    allGroupInserted.Add(new InsertedElement(fi, fi.GetLocationPointPoint(), x0, y0));
                }
            }

            return allGroupInserted;
        }

        /// <summary>
        /// Same as GetGroupElementsXY but reads indices from the virtual-grid schema's
        /// "ElementInfo" field through GetXYIndex_VG.
        /// </summary>
        public static List<InsertedElement> GetGroupElementsXY_VGGrid(List<FamilyInstance> groupElements)
        {
            List<InsertedElement> allGroupInserted = new List<InsertedElement>();

            int x0;
            int y0 = -1;
            foreach (FamilyInstance fi in groupElements)
            {
                if (GetXYIndex_VG(fi, out x0, out y0))
                {
                    allGroupInserted.Add(new InsertedElement(fi, fi.GetLocationPointPoint(), x0, y0));
                }
            }

            return allGroupInserted;
        }

        /// <summary>
        /// Looks up the grouping schema by its fixed GUID; callers treat a null result as the
        /// schema not being available.
        /// </summary>
        public static Schema GetSchema()
        {
            Schema groupingSchema = SchemaUtils.GetSchema(new Guid("AC2D1A6E-012E-487D-A751-B81D63F92ADC"));
            return groupingSchema;
        }

        /// <summary>
        /// Deserializes the grouping entity's "TypeName" XML into MepSchemaSubclass and returns
        /// true only when both indices differ from -1; any exception, such as malformed XML or a
        /// missing field, yields false with both outs at -1.
        /// </summary>
        internal static bool GetXYIndex(FamilyInstance groupFi, out int x, out int y)
        {
            x = -1;
            y = -1;
            try
            {
                Schema asGroupingSchema = GetSchema();
                if (asGroupingSchema != null)
                {
                    Entity asEntity = groupFi.GetEntity(asGroupingSchema);
                    if ((asEntity != null) && (asEntity.IsValid()))
                    {
                        string xyAsNmrsStr = asEntity.Get<string>("TypeName");
                        MepSchemaSubclass xyAsNmrsData = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(xyAsNmrsStr, typeof(MepSchemaSubclass)) as MepSchemaSubclass;
                        if (xyAsNmrsData != null)
                        {
                            if (xyAsNmrsData.XIndex != -1 && xyAsNmrsData.YIndex != -1)
                            {
                                x = xyAsNmrsData.XIndex;
                                y = xyAsNmrsData.YIndex;
                                return true;
                            }
                        }
                    }
                }
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Virtual-grid counterpart of GetXYIndex, reading the "ElementInfo" field instead; same -1
        /// and false result on any failure.
        /// </summary>
        internal static bool GetXYIndex_VG(FamilyInstance groupFi, out int x, out int y)
        {
            x = -1;
            y = -1;
            try
            {
                Schema asGroupingSchema = VirtualGrid.Schemas.VGridSchema.GetSchema();
                if (asGroupingSchema != null)
                {
                    Entity asEntity = groupFi.GetEntity(asGroupingSchema);
                    if ((asEntity != null) && (asEntity.IsValid()))
                    {
                        string xyAsNmrsStr = asEntity.Get<string>("ElementInfo");
                        MepSchemaSubclass xyAsNmrsData = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(xyAsNmrsStr, typeof(MepSchemaSubclass)) as MepSchemaSubclass;
                        if (xyAsNmrsData != null)
                        {
                            if (xyAsNmrsData.XIndex != -1 && xyAsNmrsData.YIndex != -1)
                            {
                                x = xyAsNmrsData.XIndex;
                                y = xyAsNmrsData.YIndex;
                                return true;
                            }
                        }
                    }
                }
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Collects generic-model family instances that are not curve driven (the filter is built
        /// inverted) from the spatial element's own document whose virtual-grid "SpaceInfo" equals
        /// the spatial element's UniqueId. The optional selection filter can reject further
        /// elements. Elements whose entity lacks the field are skipped by the catch.
        /// </summary>
        public static List<FamilyInstance> GetGroupElementsSubComp(SpatialElement spatialElement, ISelectionFilter additionalFilter = null)
        {
            List<FamilyInstance> groupElements = new List<FamilyInstance>();

            Schema groupingSchema = VirtualGrid.Schemas.VGridSchema.GetSchema();

            if (groupingSchema == null)
                return groupElements;

            List<ElementFilter> categoryFilter = new List<ElementFilter>();
            categoryFilter.Add(new ElementCategoryFilter(BuiltInCategory.OST_GenericModel));
            categoryFilter.Add(new ElementIsCurveDrivenFilter(true));
            categoryFilter.Add(new ElementClassFilter(typeof(FamilyInstance)));
                
            // All three filters must pass, so the category, curve-driven and class conditions are
            // combined with AND before storage is inspected.
            LogicalAndFilter extensibleStorageFilter = new LogicalAndFilter(categoryFilter);

            FilteredElementCollector collector = new FilteredElementCollector(spatialElement.Document);
            IList<Element> properElements = collector.WherePasses(extensibleStorageFilter).ToElements();
            if (properElements.Count > 0)
            {
                foreach (Element el in properElements)
                {
                    if (el != null)
                    {
                        Entity en = el.GetEntity(groupingSchema);
                        if (en.IsValid())
                        {
                            try
                            {
                                string s1 = en.Get<string>("SpaceInfo");
                                if (s1 == spatialElement.UniqueId)
                                {
                                    if (additionalFilter != null)
                                    {
                                        if (additionalFilter.AllowElement(el))
                                        {
                                            groupElements.Add(el as FamilyInstance);
                                        }
                                    }
                                    else
                                    {
                                        groupElements.Add(el as FamilyInstance);
                                    }
                                }
                            }
                            catch { }
                        }
                    }
                }
            }

            return groupElements;
        }

        /// <summary>
        /// Searches every document from GetAllDocuments for non-type, view-independent elements
        /// whose bounding box meets the spatial element's box grown by one unit below and above. It
        /// keeps those whose grouping-schema GroupName equals groupID. `as` yields null for a
        /// matching element that isn't a FamilyInstance, and that null is added as is.
        /// </summary>
        public static List<FamilyInstance> GetGroupElements(SpatialElement spatialElement, string groupID)
        {
            List<FamilyInstance> groupElements = new List<FamilyInstance>();

            Schema groupingSchema = ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas.GroupingSchema.GetSchema();

            if (groupingSchema == null)
                return groupElements;

            if (spatialElement != null)
            {
                BoundingBoxXYZ bb = spatialElement.get_BoundingBox(null);
                if (bb != null)
                {
                    Outline newOut = new Outline(new XYZ(bb.Min.X, bb.Min.Y, bb.Min.Z - 1), new XYZ(bb.Max.X, bb.Max.Y, bb.Max.Z + 1));
                    BoundingBoxIntersectsFilter boundingBoxIntersectFilter = new BoundingBoxIntersectsFilter(newOut);
                    List<Document> allDocuments = spatialElement.Document.GetAllDocuments();
                    foreach (Document doc in allDocuments)
                    {
                        FilteredElementCollector collector = new FilteredElementCollector(doc);
                        IList<Element> properElements = collector.WherePasses(boundingBoxIntersectFilter).WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements();
                        foreach (Element el in properElements)
                        {
                            if (el != null)
                            {
                                Entity en = el.GetEntity(groupingSchema);
                                if (en.IsValid())
                                {
                                    string s0 = en.Get<string>(groupingSchema.GetField("GroupName"));
                                    if (s0 == groupID)
                                    {
                                        groupElements.Add(el as FamilyInstance);
                                    }
                                }
                            }
                        }
                    }

                    
                }
            }

            return groupElements;
        }

        /// <summary>
        /// Finds the members of fi's group near fi's spatial element. A grouping-schema name takes
        /// precedence over a virtual-grid ID, and the schema used for matching follows whichever
        /// was found. If neither exists, gIdSchema stays null and an empty list is returned. The
        /// initial groupID value only matters once a schema is set, and both branches that set one
        /// overwrite it.
        /// </summary>
        public static List<FamilyInstance> GetGroupElementsFromExtensibleStorageUsingSpace(FamilyInstance fi, List<ElementFilter> categoryFilter)
        {
            List<FamilyInstance> groupElements = new List<FamilyInstance>();

            Schema gIdSchema = null;
            // make dummy group
            string groupID = "*/*--//-*--**/754921";
            GetGroup(fi);
            if (GetGroup(fi) != invalidGroup)
            {
                groupID = GetGroup(fi);
                gIdSchema = SchemaUtils.GetSchema(new Guid("AC2D1A6E-012E-487D-A751-B81D63F92ADC"));
            }
            else if (GetGroupID(fi) != "--INVALID--")
            {
                groupID = GetGroupID(fi);
                gIdSchema = VirtualGrid.Schemas.VGridSchema.GetSchema();
            }

            if (gIdSchema == null)
                return groupElements;

            SpatialElement spatialElement = fi.GetSpatialElement();
            if (spatialElement != null)
            {
                BoundingBoxXYZ bb = spatialElement.get_BoundingBox(null);
                if (bb != null)
                {
                    // The search box is the spatial element's box extended one unit upward only,
                    // unlike GetGroupElements, which also extends downward.
                    Outline bbOutline = new Outline(bb.Min, new XYZ(bb.Max.X, bb.Max.Y, bb.Max.Z + 1));
                    BoundingBoxIntersectsFilter boundingBoxIntersectFilter = new BoundingBoxIntersectsFilter(bbOutline);

                    List<Document> allDocuments = fi.Document.GetAllDocuments();
                    foreach (Document doc in allDocuments)
                    {
                            // The caller's categories are OR'd together and then AND'd with the
                            // box filter, so an element must be in one of the categories and near
                            // the space.
                            LogicalOrFilter categoryLogical = new LogicalOrFilter(categoryFilter);
                            LogicalAndFilter extensibleStorageFilter = new LogicalAndFilter(categoryLogical, boundingBoxIntersectFilter as ElementFilter);

                        FilteredElementCollector collector = new FilteredElementCollector(doc);
                        IList<Element> properElements = collector.WherePasses(extensibleStorageFilter).WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements();
                        foreach (Element el in properElements)
                        {
                            if (el != null)
                            {
                                Entity en = el.GetEntity(gIdSchema);
                                if (en.IsValid())
                                {
                                    // A match on either GroupName or, failing that, GroupID adds
                                    // the element; reading GroupID is guarded because the chosen
                                    // schema may not provide it.
                                    string s0 = en.Get<string>(gIdSchema.GetField("GroupName"));
                                    if (s0 == groupID)
                                    {
                                        groupElements.Add(el as FamilyInstance);
                                    }
                                    else
                                    {
                                        try
                                        {
                                            s0 = en.Get<string>(gIdSchema.GetField("GroupID"));
                                            if (s0 == groupID)
                                            {
                                                groupElements.Add(el as FamilyInstance);
                                            }
                                        }
                                        catch { }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return groupElements;
        }

        /// <summary>
        /// Buckets instances by their virtual-grid ID, so every instance without one lands under
        /// the "--INVALID--" key. A key is created before the optional filter runs, so a group
        /// whose members are all rejected still appears with an empty list. Null instances are
        /// skipped, and a missing schema returns an empty dictionary.
        /// </summary>
        public static Dictionary<string, List<FamilyInstance>> SortToGroups(List<FamilyInstance> groupElements, ISelectionFilter additionalFilter = null)
        {
            Dictionary<string, List<FamilyInstance>> sortedGroups = new Dictionary<string, List<FamilyInstance>>();

            Schema gridSchema = ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas.VGridSchema.GetSchema();
            if (gridSchema == null)
                return sortedGroups;

            if (groupElements.Count > 0)
            {
                foreach (FamilyInstance fi in groupElements)
                {
                    if (fi != null)
                    {
                        string groupNameKeyID = GetGroupID(fi);

                        if (!sortedGroups.ContainsKey(groupNameKeyID))
                        {
                            sortedGroups.Add(groupNameKeyID, new List<FamilyInstance>());
                        }

                        if (additionalFilter != null)
                        {
                            if (additionalFilter.AllowElement(fi))
                            {
                                sortedGroups[groupNameKeyID].Add(fi);
                            }
                        }
                        else
                        {
                            sortedGroups[groupNameKeyID].Add(fi);
                        }
                    }
                }
            }

            return sortedGroups;
        }

        /// <summary>
        /// Virtual-grid counterpart of GetGroupElements: it matches the "GroupID" field instead of
        /// GroupName and gives the box-intersection test a 0.1 tolerance; the box is still grown by
        /// one unit below and above.
        /// </summary>
        public static List<FamilyInstance> GetGroupElementsVG(SpatialElement spatialElement, string groupID)
        {
            List<FamilyInstance> groupElements = new List<FamilyInstance>();

            Schema groupingSchema = VirtualGrid.Schemas.VGridSchema.GetSchema();

            if (groupingSchema == null)
                return groupElements;

            if (spatialElement != null)
            {
                BoundingBoxXYZ bb = spatialElement.get_BoundingBox(null);
                if (bb != null)
                {
                    Outline newOut = new Outline(new XYZ(bb.Min.X, bb.Min.Y, bb.Min.Z - 1), new XYZ(bb.Max.X, bb.Max.Y, bb.Max.Z + 1));
                    BoundingBoxIntersectsFilter boundingBoxIntersectFilter = new BoundingBoxIntersectsFilter(newOut) { Tolerance = 0.1 };
                    List<Document> allDocuments = spatialElement.Document.GetAllDocuments();
                    foreach (Document doc in allDocuments)
                    {
                        FilteredElementCollector collector = new FilteredElementCollector(doc);
                        IList<Element> properElements = collector.WherePasses(boundingBoxIntersectFilter).WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements();
                        foreach (Element el in properElements)
                        {
                            if (el != null)
                            {
                                Entity en = el.GetEntity(groupingSchema);
                                if (en.IsValid())
                                {
                                    string s0 = en.Get<string>(groupingSchema.GetField("GroupID"));
                                    if (s0 == groupID)
                                    {
                                        groupElements.Add(el as FamilyInstance);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return groupElements;
        }

        /// <summary>
        /// Writes virtual-grid fields onto each inserted element using its own 1-based indices. The
        /// grid info is serialized to XML again for every element, and the same group name, spatial
        /// element, binding and extend info are shared by all of them.
        /// </summary>
        public static void MakeGroupSubcomponents(List<InsertedElement> insertedElements, string groupName,
            VirtualGrid.VirtualGridInfo gridInfo, SpatialElement spatialElement, VirtualGrid.Binding.GroupToGroupBinding binding, VirtualGrid.Schemas.LockedGroupExtendInfo extendInfo)
        {
            foreach (InsertedElement fi in insertedElements)
            {
                VirtualGrid.Schemas.VGridSchema.SetSchemaFieldsSubComponents(fi.Fi, groupName, fi.XIndex, fi.YIndex, ZenneNia.Extentions.Utilities.Serializer.SerializeXml(gridInfo), spatialElement, binding, extendInfo);
            }
        }

        /// <summary>
        /// Stamps grouping-schema fields onto each element. When no usable name is given, one new
        /// GUID string is generated before the loop, so every element in this call gets the same
        /// new group name. UpdateGroupElementsXYAuto passes an empty xParameterName.
        /// </summary>
        public static void MakeGroupXY(List<InsertedElement> duplicatedElements, SpatialElement spatialElement, string xParameterName, VirtualGrid.Binding.GroupToGroupBinding binding, string groupName = "", VirtualGrid.IVirtualGridManager vgManager = null)
        {
            if (String.IsNullOrWhiteSpace(groupName))
            {
                Guid grIdGuid = Guid.NewGuid();
                groupName = grIdGuid.ToString();
            }

            foreach (InsertedElement riel in duplicatedElements)
            {
                VirtualGrid.Schemas.GroupingSchema.SetSchemaFieldsXY(riel.Fi, xParameterName, riel.XIndex, riel.YIndex, binding, spatialElement, groupName, vgManager);
            }
        }
    }
}
