/*
 * Tells how an element's solids should be read and fetches its geometry with the chosen options.
 * Family instances are split by their family's placement type, ceilings and all other elements
 * fall back to their own geometry, and a GeometryInstance's geometry is returned already placed in
 * the model.
 */
using Autodesk.Revit.DB;

namespace TelveTor.Geometry
{
    public static class GeometryObjectUtils
    {
        public static ElementGeometryType GetElementGeometryType(Element element)
        {
            if (element == null)
                return ElementGeometryType.Undefined;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                // A missing symbol or family counts as not work-plane based, so such an instance
                // falls through to TITLE_TEXT2.
                Family family = instance.Symbol == null ? null : instance.Symbol.Family;
                if (family != null && family.FamilyPlacementType == FamilyPlacementType.WorkPlaneBased)
                    return ElementGeometryType.FamilyInstanceFaceBased;
                return ElementGeometryType.TITLE_TEXT2;
            }
            // Ceiling has the same value as LinesFromElementGeometry, so this branch and the
            // fallback return the same result.
            if (element is Ceiling)
                return ElementGeometryType.Ceiling;
            return ElementGeometryType.LinesFromElementGeometry;
        }

        /// <summary>
        /// The element's geometry with these options; detailLevel applies when no view is given.
        /// Options come from application when given.
        /// </summary>
        public static GeometryElement GetGeometryElement(Element element, Autodesk.Revit.Creation.Application application, View view,
            bool computeReferences, bool includeNonVisibleObjects, ViewDetailLevel detailLevel)
        {
            Options options = application != null ? application.NewGeometryOptions() : new Options();
            options.ComputeReferences = computeReferences;
            options.IncludeNonVisibleObjects = includeNonVisibleObjects;
            // Only one of View or DetailLevel is set: with a view given, detailLevel is ignored.
            if (view != null)
                options.View = view;
            else
                options.DetailLevel = detailLevel;
            return element.get_Geometry(options);
        }

        /// <summary>
        /// The geometry of a family instance's GeometryInstance, in model coordinates; null for
        /// any other object.
        /// </summary>
        public static GeometryElement GetInstanceGeometryElementFromGeometryInstance(GeometryObject geometryObject)
        {
            GeometryInstance instance = geometryObject as GeometryInstance;
            // The as-cast yields null for any other geometry object, so this returns null instead
            // of throwing.
            return instance == null ? null : instance.GetInstanceGeometry();
        }
    }
}
