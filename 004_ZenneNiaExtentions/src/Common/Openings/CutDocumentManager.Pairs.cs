using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.CutOpening;
using ZenneNia.Extentions.CutOpening.PersistenceData;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// The elements of opening pairs looked up in the project and its links, and the transaction the
    /// openings' records are written in.
    /// </summary>
    public partial class CutDocumentManager
    {
        private Transaction _transaction;

        /// <summary>
        /// includeDocumentInstances also takes the links of the linked models.
        /// </summary>
        public CutDocumentManager(UIApplication uiApp, bool includeDocumentInstances) : this(uiApp)
        {
            if (includeDocumentInstances)
            {
                allDocumentsInfo = DocumentInfo.GetAllDocumentsInformation(currentProjectDocument, false, true, true);
            }
        }

        public UIApplication UiApp
        {
            get { return _uiApp; }
        }

        /// <summary>The categories whose elements cut openings.</summary>
        public List<int> CuttingCategories
        {
            get { return GlobalParametersOpenings.predefinedCategoriesCutting; }
        }

        /// <summary>The categories of the elements openings are cut in.</summary>
        public List<int> HostCategories
        {
            get { return GlobalParametersOpenings.PredefinedHostCategoriesToCut(); }
        }

        /// <summary>The title of the project, as the records of the cutting elements name their model.</summary>
        public string CurrentProjectFileName
        {
            get { return currentProjectDocument.Title; }
        }

        public bool IsValidCuttingElement(Element element)
        {
            return !(element is ElementType) && element.Category != null && CuttingCategories.Contains(element.Category.Id.IntegerValue);
        }

        public bool IsValidHost(Element element)
        {
            return !(element is ElementType) && element.Category != null && HostCategories.Contains(element.Category.Id.IntegerValue);
        }

        /// <summary>
        /// The open model whose title is the given one (an interference report names it with or without
        /// its extension), or null.
        /// </summary>
        public Document GetDocumentByTitleOrDefault(string title)
        {
            if (string.IsNullOrWhiteSpace(title))
                return null;
            string name = title.Trim();
            return AllDocuments.FirstOrDefault(d => d != null && (string.Equals(d.Title, name, System.StringComparison.OrdinalIgnoreCase)
                || string.Equals(d.Title, Path.GetFileNameWithoutExtension(name), System.StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>The cutting element with the id in the given model, else the first one with the id in any model.</summary>
        public Element GetPipeFromPipeDocumentOrFallback(ElementId id, Document document)
        {
            Element element = document == null ? null : CollectorUtils.GetElement(document, id);
            if (element != null && IsValidCuttingElement(element))
                return element;
            return CommonCutOpening.GetPipe(id.IntegerValue, AllDocuments);
        }

        /// <summary>The host with the id in the given model, else the first one with the id in any model.</summary>
        public Element GetHostFromHostDocumentOrFallback(ElementId id, Document document)
        {
            if (id == null)
                return null;
            Element element = document == null ? null : CollectorUtils.GetElement(document, id);
            if (element != null && IsValidHost(element))
                return element;
            return CommonCutOpening.GetHost(id.IntegerValue, AllDocuments);
        }

        /// <summary>The pair's cutting element: by its unique id, else by its id.</summary>
        public Element GetPipe(ElementPair pair)
        {
            if (pair == null || pair.CuttingElement == null)
                return null;
            Element element = string.IsNullOrWhiteSpace(pair.CuttingElement.GUID) ? null : CommonCutOpening.GetPipe(pair.CuttingElement.GUID, AllDocuments);
            return element ?? CommonCutOpening.GetPipe(pair.CuttingElement.Id, AllDocuments);
        }

        /// <summary>The pair's host: by its unique id, else by its id.</summary>
        public Element GetHost(ElementPair pair)
        {
            if (pair == null || pair.HostElement == null)
                return null;
            Element element = string.IsNullOrWhiteSpace(pair.HostElement.GUID) ? null : CommonCutOpening.GetHost(pair.HostElement.GUID, AllDocuments);
            return element ?? CommonCutOpening.GetHost(pair.HostElement.Id, AllDocuments);
        }

        /// <summary>The opening inserted for the pair in the project.</summary>
        public Element GetOpening(ElementPair pair)
        {
            return GetInserted(pair, GlobalParametersOpenings.openingCategories);
        }

        /// <summary>The structural opening inserted for the pair's window or door in the project.</summary>
        public Element GetWindowDoor(ElementPair pair)
        {
            return GetInserted(pair, GlobalParametersOpenings.StructuralOpeningCategories);
        }

        private Element GetInserted(ElementPair pair, List<int> categories)
        {
            if (pair == null)
                return null;
            Element element = string.IsNullOrWhiteSpace(pair.GUID) ? null : CollectorUtils.GetElement(currentProjectDocument, pair.GUID);
            if (element == null && pair.Id > 0)
                element = CollectorUtils.GetElement(currentProjectDocument, pair.Id);
            return element != null && element.Category != null && categories.Contains(element.Category.Id.IntegerValue) ? element : null;
        }

        /// <summary>The link instance the pair's cutting element is seen through.</summary>
        public Element GetRVTInstanceForCuttingElement(ElementPair pair)
        {
            if (pair == null || pair.CuttingElement == null || string.IsNullOrWhiteSpace(pair.CuttingElement.LinkedDocInstancesGUID))
                return null;
            return CollectorUtils.GetElement(currentProjectDocument, pair.CuttingElement.LinkedDocInstancesGUID) as RevitLinkInstance;
        }

        /// <summary>Finds the opening, cutting element and host of each pair (and of the pairs it joins).</summary>
        public void CollectElementsForOpeningElementPairs(List<ElementPair> pairs)
        {
            foreach (ElementPair pair in pairs.Where(p => p != null))
            {
                pair.oElement = GetOpening(pair);
                pair.CuttingElement.oElement = GetPipe(pair);
                pair.HostElement.oElement = GetHost(pair);
                if (pair.SubElementPairs != null)
                    CollectElementsForOpeningElementPairs(pair.SubElementPairs);
            }
        }

        /// <summary>
        /// Finds the structural opening, the window or door (in its link when it stands in one) and the
        /// wall of each pair.
        /// </summary>
        public void CollectElementsForStructuralOpeningElementPairs(List<ElementPair> pairs)
        {
            foreach (ElementPair pair in pairs.Where(p => p != null))
            {
                pair.oElement = GetWindowDoor(pair);
                Document cuttingDocument = currentProjectDocument;
                if (!string.IsNullOrWhiteSpace(pair.CuttingElement.LinkedDocInstancesGUID))
                {
                    DocumentInfo link = DocumentInfo.GetLinkedDocument(allDocumentsInfo, pair.CuttingElement.LinkedDocInstancesGUID);
                    cuttingDocument = link == null ? null : link.document;
                }
                pair.CuttingElement.oElement = cuttingDocument == null ? null : CollectorUtils.GetElement(cuttingDocument, pair.CuttingElement.GUID);
                pair.HostElement.oElement = CollectorUtils.GetElement(currentProjectDocument, pair.HostElement.GUID) as Wall;
            }
        }

        /// <summary>The windows and doors of every model that are not nested in another family.</summary>
        public static List<ElementAndDocumentInformation> GetAllProjectNotNestedWindowsAndDoors(List<DocumentInfo> documentsInfo)
        {
            List<ElementAndDocumentInformation> result = new List<ElementAndDocumentInformation>();
            foreach (DocumentInfo info in documentsInfo.Where(d => d.document != null))
            {
                foreach (int category in GlobalParametersOpenings.StructuralOpeningCategories)
                {
                    result.AddRange(new FilteredElementCollector(info.document).OfCategory((BuiltInCategory)category).OfClass(typeof(FamilyInstance))
                        .Cast<FamilyInstance>().Where(instance => instance.SuperComponent == null)
                        .Select(instance => new ElementAndDocumentInformation(instance, info)));
                }
            }
            return result;
        }

        public List<Element> GetIfcElements()
        {
            return IFC.IFC_Finder.GetIfcElements(AllDocuments);
        }

        public void StartTransaction(string name)
        {
            _transaction = new Transaction(currentProjectDocument, name);
            _transaction.Start();
        }

        public void CommitTransaction()
        {
            _transaction.Commit();
            _transaction = null;
        }

        public void RegenerateDocument()
        {
            currentProjectDocument.Regenerate();
        }

        /// <summary>
        /// The outer diameter of a round run: a pipe's "Outside Diameter" (else its diameter), a round
        /// duct's diameter; null for other sections.
        /// </summary>
        public static double? GetPipeOuterDiameter(Element element)
        {
            Parameter diameter = element.GetParameter("Outside Diameter")
                ?? element.GetParameter(BuiltInParameter.RBS_PIPE_DIAMETER_PARAM)
                ?? element.GetParameter(BuiltInParameter.RBS_CURVE_DIAMETER_PARAM);
            return diameter != null && diameter.StorageType == StorageType.Double ? diameter.AsDouble() : (double?)null;
        }

        /// <summary>A pipe's "Inside Diameter"; null when the element has none.</summary>
        public static double? GetPipeInnerDiameter(Element element)
        {
            Parameter diameter = element.GetParameter("Inside Diameter");
            return diameter != null && diameter.StorageType == StorageType.Double ? diameter.AsDouble() : (double?)null;
        }

        /// <summary>
        /// The generic model type that openings of the shape are placed with: the first whose type or
        /// placed instances have the shape's size parameter (D for round, b for rectangular openings).
        /// </summary>
        public static FamilySymbol GetOpeningSymbolByOpeningShape(Document document, OpeningShape shape)
        {
            string sizeParameter = shape == OpeningShape.Round ? GlobalParametersOpenings.D_ParameterName : GlobalParametersOpenings.b_ParameterName;
            List<FamilyInstance> instances = new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel)
                .OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList();
            return new FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_GenericModel).OfClass(typeof(FamilySymbol))
                .Cast<FamilySymbol>()
                .FirstOrDefault(symbol => symbol.GetParameter(sizeParameter) != null
                    || instances.Any(instance => instance.Symbol.Id == symbol.Id && instance.GetParameter(sizeParameter) != null));
        }
    }
}
