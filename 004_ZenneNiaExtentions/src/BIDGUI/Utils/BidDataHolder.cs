using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Migrate2013.Schedules;

namespace ZenneNia.Extentions.BIDGUI.Utils
{
    /// <summary>
    /// The data of the BID browser: the elements it shows (with their infos), their categories and
    /// parameters, the parameters chosen as columns, and the table built from them. The element
    /// rows carry their info in the column GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid.
    /// </summary>
    public class BidDataHolder
    {
        private List<ElementInfoCS> _allElements = new List<ElementInfoCS>();
        private List<ParameterInfo> _allParameters;
        private List<ParameterInfo> _selectedParameters = new List<ParameterInfo>();

        public DocumentContainer DocumentHolder { get; set; }
        /// <summary>The categories (ids) whose elements are shown when none are selected.</summary>
        public HashSet<int> PredefinedCategories { get; set; }
        /// <summary>Columns that are not shown.</summary>
        public List<string> HiddenColumns { get; set; }
        /// <summary>Fills what a caller adds to each element's info.</summary>
        public Action<ElementInfoCS> CollectAdditionalInfoForElement { get; set; }
        /// <summary>Which elements are shown; null shows all.</summary>
        public Func<Element, bool> FilterElementFunction { get; set; }
        /// <summary>Narrows the elements the user deletes; null deletes all.</summary>
        public Func<ElementSet, ElementSet> FilterElementsForDelete { get; set; }
        public Dictionary<string, List<string>> FormDefaultGrouping { get; set; }
        public List<ParameterInfo> FormDefaultParameters { get; set; }
        /// <summary>The schedule fields of the shown categories.</summary>
        public IList<SchedulableField> SchedulableFields { get; private set; }
        /// <summary>The table BuildTable made.</summary>
        public DataTable DT { get; private set; }

        /// <summary>The shown elements with their infos.</summary>
        public List<ElementInfoCS> AllElements
        {
            get { return _allElements; }
            set
            {
                _allElements = value ?? new List<ElementInfoCS>();
                _allParameters = null;
            }
        }

        public List<Element> AllElementsAsElements
        {
            get { return _allElements.Where(i => i != null && i.Element != null).Select(i => i.Element).ToList(); }
        }

        /// <summary>The categories of the shown elements, each once.</summary>
        public List<Category> Categories
        {
            get
            {
                List<Category> categories = new List<Category>();
                foreach (Element element in AllElementsAsElements)
                {
                    if (element.Category != null && !categories.Any(c => c.Id.IntegerValue == element.Category.Id.IntegerValue))
                        categories.Add(element.Category);
                }
                return categories;
            }
        }

        public List<int> CategoriesId
        {
            get { return Categories.Select(c => c.Id.IntegerValue).ToList(); }
        }

        /// <summary>The instance and type parameters of the shown elements, each name once.</summary>
        public List<ParameterInfo> AllParameters
        {
            get
            {
                if (_allParameters == null)
                {
                    _allParameters = new List<ParameterInfo>();
                    foreach (Element element in AllElementsAsElements)
                    {
                        AddParameters(element, true);
                        AddParameters(ElementInfoUtils.GetObjectTypeAsElement(element), false);
                    }
                }
                return _allParameters;
            }
        }

        /// <summary>The parameters shown as columns; never null.</summary>
        public List<ParameterInfo> SelectedParameters
        {
            get { return _selectedParameters; }
            set { _selectedParameters = value ?? new List<ParameterInfo>(); }
        }

        private void AddParameters(Element element, bool instance)
        {
            if (element == null)
                return;
            foreach (Parameter parameter in element.Parameters)
            {
                if (parameter != null && parameter.Definition != null && !_allParameters.Any(p => p.Name == parameter.Definition.Name))
                    _allParameters.Add(new ParameterInfo(parameter, instance));
            }
        }

        public bool CategoriesAreSet()
        {
            return Categories.Count > 0;
        }

        public List<string> GetBidDataCategoryNames()
        {
            return Categories.Select(c => c.Name).ToList();
        }

        /// <summary>The shown elements of the category.</summary>
        public List<Element> GetAllElementsAsElementsForCategory(int categoryId)
        {
            return AllElementsAsElements.Where(e => e.Category != null && e.Category.Id.IntegerValue == categoryId).ToList();
        }

        /// <summary>The shown curtain walls.</summary>
        public List<Element> GetAllCurtainWallsElements()
        {
            return AllElementsAsElements.Where(e => e is Wall && ((Wall)e).WallType != null && ((Wall)e).WallType.Kind == WallKind.Curtain).ToList();
        }

        /// <summary>The infos of the elements that FilterElementFunction lets through, with what CollectAdditionalInfoForElement adds.</summary>
        public List<ElementInfoCS> ConvertElementsToElementInfo(List<Element> elements)
        {
            List<ElementInfoCS> infos = new List<ElementInfoCS>();
            if (elements == null)
                return infos;
            foreach (Element element in elements)
            {
                if (element == null || (FilterElementFunction != null && !FilterElementFunction(element)))
                    continue;
                ElementInfoCS info = new ElementInfoCS(element, true);
                if (CollectAdditionalInfoForElement != null)
                    CollectAdditionalInfoForElement(info);
                infos.Add(info);
            }
            return infos;
        }

        /// <summary>The schedule fields of the shown category, or those every category has when there are several.</summary>
        public void ExtractSchedulableFields()
        {
            List<Category> categories = Categories;
            if (DocumentHolder == null || categories.Count == 0)
                return;
            SchedulableFields = ScheduleManager.GetCategorySchedulableFields(DocumentHolder.CurrentProjectDocument,
                categories.Count > 1 ? ElementId.InvalidElementId : categories[0].Id);
        }

        /// <summary>
        /// The table of the shown elements: a row per element with its info fields, its info
        /// (BidBrowserField_ZALTEZAElementHid), a column per selected parameter (its value as text, from
        /// the element or its type) and the row's parameters (BidBrowserField_ParameterInfoList). The
        /// columns named in HiddenColumns are left out unless withHiddenColumns.
        /// </summary>
        public void BuildTable(bool withHiddenColumns)
        {
            DataTable table = ElementInfoCS.ElementInfoList2DataTable(_allElements.Where(i => i != null && i.Element != null));
            table.Columns.Add(GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid, typeof(ElementInfoCS));
            table.Columns.Add(GlobalConstantsBid.BidBrowserField_ParameterInfoList, typeof(object));
            List<string> parameterNames = new List<string>();
            foreach (ParameterInfo parameterInfo in SelectedParameters)
            {
                string name = ParameterInfo.GetParameterInfoName(parameterInfo);
                if (!string.IsNullOrEmpty(name) && !table.Columns.Contains(name))
                {
                    table.Columns.Add(name);
                    parameterNames.Add(name);
                }
            }

            int index = 0;
            foreach (ElementInfoCS info in _allElements.Where(i => i != null && i.Element != null))
            {
                DataRow row = table.Rows[index++];
                row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] = info;
                List<ParameterInfo> rowParameters = new List<ParameterInfo>();
                foreach (string name in parameterNames)
                {
                    string value = ElementInfoCS.GetValueString(info, name, null);
                    row[name] = string.IsNullOrEmpty(value) ? (object)DBNull.Value : value;
                    Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(info.Element, name);
                    if (parameter != null)
                        rowParameters.Add(new ParameterInfo(parameter, parameter.Element.Id == info.Element.Id));
                }
                row[GlobalConstantsBid.BidBrowserField_ParameterInfoList] = rowParameters;
            }

            if (!withHiddenColumns && HiddenColumns != null)
            {
                foreach (string column in HiddenColumns)
                {
                    if (table.Columns.Contains(column) && column != GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid)
                        table.Columns.Remove(column);
                }
            }
            DT = table;
        }
    }
}
