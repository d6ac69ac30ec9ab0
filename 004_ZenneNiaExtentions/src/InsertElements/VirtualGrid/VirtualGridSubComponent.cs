/*
 * Finds virtual grid family instances and grouping elements in a Revit model, from the current
 * selection, a user prompt, or a scan of spatial elements. The selection helpers test the existing
 * selection with the caller's ISelectionFilter, and they prompt for a single pick only when that
 * yields nothing. The spatial scans use each spatial element's bounding box as a coarse prefilter.
 * They then keep the instances whose parent spatial element has the same UniqueId, optionally
 * narrowed to a list of group IDs. GetUniqueGroupsFromElements builds such a list from grid schema
 * entities, so its output can feed the scans.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Tallenex.Mui;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;
using TelveTor.ElementExtentions;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    public class VirtualGridSubcomponent
    {
        /// <summary>
        /// Gets Virtual Grid Subcomponents from selection. Prompts if not found.
        /// </summary>
        public static List<FamilyInstance> GetVGSubComponentsFromSelectionOrPrompt(Document doc, ISelectionFilter filter)
        {
            // get selected elements in views
            List<Element> selectedElements = SelectionUtils.GetElementsSelected(doc);

            // get spacing configuration
            List<FamilyInstance> spacingElements = new List<FamilyInstance>();

            // find if something is selected
            FamilyInstance foundSpacingComponent = null;

            // if nothing found prompt to select
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // Every selected element the filter accepts is collected, so a multi-selection can
                // return several instances. Accepted elements that are not FamilyInstance are
                // dropped by the cast below.
                foreach (Element e in selectedElements)
                {
                    // filter if it is ok
                    if (filter.AllowElement(e))
                    {
                        foundSpacingComponent = e as FamilyInstance;
                        if (foundSpacingComponent != null)
                        { spacingElements.Add(foundSpacingComponent); }
                    }
                }
            }

            // The prompt runs only when the selection produced no accepted instance. It returns at
            // most one element, so the prompted path yields a list of zero or one instances.
            if (spacingElements.Count == 0)
            {
                // Prompt to select
                Element fromPrompt = SelectionUtils.PromptUserToSelectInModel(new UIDocument(doc),
                                                                              ObjectType.Element,
                                                                              filter, Localization.GetString("globalCaptionSelectVirtuallGrid"),
                                                                              true);
                if (fromPrompt != null)
                {
                    foundSpacingComponent = fromPrompt as FamilyInstance;
                    if (foundSpacingComponent != null)
                    {
                        spacingElements.Add(foundSpacingComponent);
                    }
                }
            }

            // An empty list is returned when neither the selection nor the prompt supplied an
            // accepted FamilyInstance.
            return spacingElements;
        }

        /// <summary>
        /// Gets all virtual grid subcomponents under certain spatial elements
        /// </summary>
        public static List<FamilyInstance> GetAllVGSubcomponentsInSpatialElements(List<SpatialElement> foundSpatialElements,
            List<string> uniqueGroupIds, ICollection<int> categoryIds, ISelectionFilter filter)
        {
            // An instance passes the category stage if any of the filters built from categoryIds
            // passes. This filter is built once and reused for every spatial element.
            ElementFilter categoryFilter = new LogicalOrFilter(ElementFilterUtils.GetCategoryFilter(categoryIds));
            List<FamilyInstance> virtualGridSubComponents = new List<FamilyInstance>();

            // An instance matches only the spatial element whose UniqueId equals its parent's, so
            // it is added once, unless the same spatial element appears twice in the input list.
            foreach (SpatialElement s in foundSpatialElements)
            {
                string spatialElementID = s.UniqueId;
                // get_BoundingBox(null) uses model extents; an unplaced or unbounded element has
                // none and is skipped.
                BoundingBoxXYZ bb = s.get_BoundingBox(null);
                if (bb == null) continue;
                Outline outline = new Outline(bb.Min, bb.Max);
                if (outline == null) continue;

                // The bounding box only narrows the candidates, because overlapping boxes of
                // neighbouring rooms let in instances from other rooms; the parent check below
                // removes those. The tolerance is in Revit internal length units (feet).
                BoundingBoxIntersectsFilter bbFilter = new BoundingBoxIntersectsFilter(outline);
                bbFilter.Tolerance = 0.1;

                FilteredElementCollector collector = new FilteredElementCollector(s.Document);
                collector.WherePasses(bbFilter);

                if (collector != null)
                {
                    // These calls add conditions to the same collector that already holds the
                    // bounding box filter. Enumeration therefore yields non-type FamilyInstance
                    // elements that pass both filters.
                    collector.OfClass(typeof(FamilyInstance))
                        .WhereElementIsNotElementType()
                                    .WherePasses(categoryFilter);

                    foreach (Element e in collector)
                    {
                        FamilyInstance instance = e as FamilyInstance;
                        if (instance != null && e != null && instance.Category != null)
                        {
                            // Membership is decided by comparing the UniqueId of the instance's
                            // parent with the current spatial element, not by geometry.
                            SpatialElement parentElement = instance.GetSpatialElement(false);
                            if (parentElement != null && parentElement.UniqueId == spatialElementID)
                            {
                                // A null uniqueGroupIds means no group restriction. An empty list
                                // instead rejects every instance, because Contains never matches.
                                if (uniqueGroupIds == null)
                                {
                                    if (filter.AllowElement(e)) virtualGridSubComponents.Add(instance);
                                } else
                                {
                                    // Only the group ID is compared here, and the caller's filter
                                    // is applied after the group test passes.
                                    string thisGroup = RvtGroup.GetGroupID(instance);
                                    if (uniqueGroupIds != null && uniqueGroupIds.Contains(thisGroup))
                                    {
                                        if (filter.AllowElement(e)) virtualGridSubComponents.Add(instance);
                                    }
                                }
                            } // are in this space
                        } // it is a family instance
                    } // go over family instances        
                }
            }

            return virtualGridSubComponents;
        }

        /// <summary>
        /// Runs the same scan as GetAllVGSubcomponentsInSpatialElements, but with no selection
        /// filter and a different group lookup. It compares the group string first and falls back
        /// to the group ID when that string is one of the two invalid markers.
        /// </summary>
        public static List<FamilyInstance> GetAllGroupingElementsInSpatialElements(List<SpatialElement> foundSpatialElements,
            List<string> uniqueGroupIds, ICollection<int> categoryIds)
        {
            ElementFilter categoryFilter = new LogicalOrFilter(ElementFilterUtils.GetCategoryFilter(categoryIds));
            List<FamilyInstance> virtualGridSubComponents = new List<FamilyInstance>();

            foreach (SpatialElement s in foundSpatialElements)
            {
                string spatialElementID = s.UniqueId;
                BoundingBoxXYZ bb = s.get_BoundingBox(null);
                if (bb == null) continue;
                Outline outline = new Outline(bb.Min, bb.Max);
                if (outline == null) continue;

                BoundingBoxIntersectsFilter bbFilter = new BoundingBoxIntersectsFilter(outline);
                bbFilter.Tolerance = 0.1;

                FilteredElementCollector collector = new FilteredElementCollector(s.Document);
                collector.WherePasses(bbFilter);

                if (collector != null)
                {
                    collector.OfClass(typeof(FamilyInstance))
                        .WhereElementIsNotElementType()
                                    .WherePasses(categoryFilter);

                    foreach (Element e in collector)
                    {
                        FamilyInstance instance = e as FamilyInstance;
                        if (instance != null && e != null && instance.Category != null)
                        {
                            SpatialElement parentElement = instance.GetSpatialElement(false);
                            if (parentElement != null && parentElement.UniqueId == spatialElementID)
                            {
                                if (uniqueGroupIds == null)
                                {
                                    virtualGridSubComponents.Add(instance);
                                } else
                                {
                                    string thisGroup = RvtGroup.GetGroup(instance);
                                    // For example, an instance whose group string is "--INVALID--"
                                    // is matched on its group ID instead, so both kinds of key can
                                    // appear in uniqueGroupIds.
                                    if (thisGroup == "--INVALID--" || thisGroup == "-INVALID_GROUP-")
                                    {
                                        // lets see if we have group id
                                        thisGroup = RvtGroup.GetGroupID(instance);
                                    }

                                    if (uniqueGroupIds != null && uniqueGroupIds.Contains(thisGroup))
                                    {                                      
                                        virtualGridSubComponents.Add(instance);                                        
                                    }
                                }
                            } // are in this space
                        } // it is a family instance
                    } // go over family instances        
                }
            }

            return virtualGridSubComponents;
        }

        /// <summary>
        /// Gets virtual grid from selection or prompt
        /// </summary>
        public static FamilyInstance GetVirtualGridFromSelectionOrPrompt(Document doc, ISelectionFilter vgFilter)
        {
            // get selected elements in views
            List<Element> selectedElements = SelectionUtils.GetElementsSelected(doc);

            // find if something is selected
            FamilyInstance foundVirtualGrid = null;

            // if nothing found prompt to select
            if (selectedElements != null && selectedElements.Count > 0)
            {
                // The first selected element the filter accepts is returned at once, even if later
                // ones also pass.
                foreach(Element e in selectedElements)
                {
                    if (vgFilter.AllowElement(e))
                    { foundVirtualGrid = e as FamilyInstance; return foundVirtualGrid; }
                }
            }

            if (foundVirtualGrid != null)
            { return foundVirtualGrid; }

            // Prompt to select
            Element fromPrompt = SelectionUtils.PromptUserToSelectInModel(new UIDocument(doc),
                                                                          ObjectType.Element,    
                                                                          vgFilter,
                                                            Localization.GetString("globalCaptionSelectVirtuallGrid"),
                                                                          true);
            // A null prompt result is passed through, so the method returns null in that case.
            if (fromPrompt != null)
            {
                foundVirtualGrid = fromPrompt as FamilyInstance;
            }

            return foundVirtualGrid;
        }       

        /// <summary>
        /// Reads the grouping schema entity on the given instance and deserializes its TypeName XML
        /// into MepSchemaSubclass. It then uses the binding's BindsToGroup to look up virtual grid
        /// instances in the same spatial element and returns the first one. Null is returned when
        /// there is no parent spatial element, the schema is missing, the entity is invalid, the
        /// deserialization or the binding gives null, or no grid is found.
        /// </summary>
        public static FamilyInstance GetVGSubComponentFromElement(Document doc, FamilyInstance selectedFI)
        {
            // make sure it is groupin element
            SpatialElement space = selectedFI.GetSpatialElement(false);
            if (space != null)
            {
                Schema schema = GroupingSchema.GetSchema();
                if (schema == null) return null;

                Entity ent = selectedFI.GetEntity(schema);
                if (ent.IsValid())
                {
                    string xml = ent.Get<string>("TypeName");
                    MepSchemaSubclass typeData = TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(xml, typeof(MepSchemaSubclass)) as MepSchemaSubclass;
                    if (typeData != null)
                    {
                        GroupToGroupBinding binding = typeData.binding;
                        if (binding != null)
                        {
                            // got the grouping element, now lets find virtual grid
                            List<FamilyInstance> foundVg = RvtGroup.GetGroupElementsVG(space, binding.BindsToGroup);
                            // When several grid instances match, only the first in the returned
                            // order is used.
                            if (foundVg.Count > 0) return foundVg[0];
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Collects the distinct, non-blank GroupID values from the grid schema entities of the
        /// given instances, in first-seen order. Instances without a valid entity are skipped. For
        /// example, IDs A, B, A and a blank give [A, B], and a null list or a missing schema gives
        /// an empty list.
        /// </summary>
        public static List<string> GetUniqueGroupsFromElements(List<FamilyInstance> vgSubcomponents)
        {
            List<string> uniqueGroups = new List<string>();
            if (vgSubcomponents != null)
            {
                Schema GridSchema = VGridSchema.GetSchema();
                if (GridSchema != null)
                {
                    foreach(FamilyInstance fi in vgSubcomponents)
                    {
                        Entity e = fi.GetEntity(GridSchema);
                        if (!e.IsValid()) continue;
                            
                        string groupid = e.Get<string>("GroupID");
                        if (string.IsNullOrWhiteSpace(groupid)) continue;

                        // The linear Any check removes duplicates while keeping first-seen order.
                        // The comparison is ordinal and case-sensitive.
                        if (!uniqueGroups.Any(x => x == groupid))
                            uniqueGroups.Add(groupid);
                    }
                }
            }

            return uniqueGroups;
        }
    }
}
