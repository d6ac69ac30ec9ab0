using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.ElementUtils.StorageClasses;
using ZenneNia.Extentions.Common.StorageClasses;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    /// <summary>
    /// The element (duct, pipe, cable tray, conduit, IFC element or window/door) an opening is cut for,
    /// as kept with the opening data (XML): its ids, file, category, location line and sizes.
    /// </summary>
    public class CuttingElement : ISpecialStructWithElementId
    {
        [XmlIgnore]
        public Element oElement;
        public int Id { get; set; }
        /// <summary>The element's unique id.</summary>
        public string GUID;
        /// <summary>The file name of the model the element is in.</summary>
        public string RvtFileName;
        public string PairGuid;
        /// <summary>The unique id of the link instance, when the element is in a linked model.</summary>
        public string LinkedDocInstancesGUID;
        public CategoryInfo Category;
        /// <summary>The category name the interference report gives.</summary>
        public string CutCategoryName;
        public LinePoints LocationLine;
        public HermiteSplineLine HermiteSpline;
        /// <summary>Insulation thickness (feet) when the opening was computed.</summary>
        public double InsulationThickness;
        public bool IsIFCElement;
        public string IFC_GUID;
        public InsertElementData IFCElementData;
        /// <summary>Parameters exported with the element by the program that wrote the openings file.</summary>
        public List<ParameterInfo> ExportParameters;

        private ElementCategory _elementCategory;

        public CuttingElement()
        {
        }

        public CuttingElement(Element element)
        {
            oElement = element;
            if (element == null) return;
            Id = element.Id.IntegerValue;
            GUID = element.UniqueId;
            RvtFileName = Path.GetFileName(element.Document.PathName);
            Category = new CategoryInfo(element);
        }

        /// <summary>
        /// The group of the element for the openings tree: IFC elements, ducts by their section,
        /// pipes by their system classification, cable trays and conduits. Taken from the element while
        /// it is known, else the kept value.
        /// </summary>
        public ElementCategory ElementCategory
        {
            get
            {
                if (IsIFCElement)
                    return ElementCategory.IfcElement;
                if (oElement != null)
                    _elementCategory = GetElementCategory(oElement);
                return _elementCategory;
            }
            set { _elementCategory = value; }
        }

        private static ElementCategory GetElementCategory(Element element)
        {
            if (element.Category == null)
                return ElementCategory.None;
            switch ((BuiltInCategory)element.Category.Id.IntegerValue)
            {
                case BuiltInCategory.OST_DuctCurves:
                case BuiltInCategory.OST_FlexDuctCurves:
                    return IsRound(element) ? ElementCategory.RoundDuct : ElementCategory.RectangularDuct;
                case BuiltInCategory.OST_PipeCurves:
                case BuiltInCategory.OST_FlexPipeCurves:
                    string classification = TelveTor.ElementUtils.ParameterUtils.GetParameterValueString(element, BuiltInParameter.RBS_SYSTEM_CLASSIFICATION_PARAM) ?? "";
                    if (classification.Contains("Fire"))
                        return ElementCategory.PipesFireProtection;
                    if (classification.Contains("Sanitary"))
                        return ElementCategory.PipesSanitary;
                    if (classification.Contains("Hydronic"))
                        return ElementCategory.PipesHeating;
                    return ElementCategory.PipesPlumbing;
                case BuiltInCategory.OST_CableTray:
                    return ElementCategory.CableTrays;
                case BuiltInCategory.OST_Conduit:
                    return ElementCategory.Conduits;
            }
            return ElementCategory.None;
        }

        /// <summary>A duct is round when its connectors are; without connectors, when it has a diameter.</summary>
        private static bool IsRound(Element element)
        {
            MEPCurve curve = element as MEPCurve;
            if (curve != null && curve.ConnectorManager != null)
            {
                Connector connector = curve.ConnectorManager.Connectors.Cast<Connector>().FirstOrDefault();
                if (connector != null)
                    return connector.Shape == ConnectorProfileType.Round;
            }
            return element.get_Parameter(BuiltInParameter.RBS_CURVE_DIAMETER_PARAM) != null;
        }

        /// <summary>
        /// Gives a row of an element that is not in the model (read from an openings file) the values it
        /// is grouped by: its id, file, category.
        /// </summary>
        public void AssignBidGroupingParametersForElementInfoCS(ElementInfoCS info)
        {
            if (info == null) return;
            info.Id = Id;
            info.Document = RvtFileName;
            info.FullId = Id + "-" + RvtFileName;
            info.Category = Category != null && !string.IsNullOrEmpty(Category.Name) ? Category.Name : CutCategoryName;
            info.FamilyTypeName = info.Category;
        }
    }
}
