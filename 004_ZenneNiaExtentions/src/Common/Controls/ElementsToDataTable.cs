using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ZenneNia.UnitUtilities;
using GC = TelveTor.Global.GlobalConstants;
using GCBID = ZenneNia.Extentions.Common.Controls.GlobalConstantsBid;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Builds a browser's data table: one row per element with its ElementInfoCS (hidden element
    /// column), the names of the parameters that may be edited in the row (hidden), the grouping
    /// fields the element info gives (text) and a column per parameter the elements have: doubles in
    /// display units, integers, texts, and for element ids the name of the element referred to.
    /// </summary>
    public class ElementsToDataTable
    {
        /// <summary>The grouping fields an element info gives a value for.</summary>
        public static readonly string[] GroupingFields =
        {
            GCBID.ParameterName_Document, GCBID.ParameterName_Level, GCBID.ParameterName_Category, GCBID.ParameterName_Family, GC.ParameterName_Type,
            GCBID.ParameterName_Type_Mark, GCBID.ParameterName_Phase, GC.ParameterName_Mark, GCBID.ParameterName_Id, GCBID.ParameterName_System_Type,
            GCBID.ParameterName_System_Name, GC.ParameterName_Zone_Name, GCBID.ParameterName_Space_Name, GCBID.ParameterName_Space_Number,
            GCBID.ParameterName_Department, GCBID.ParameterName_Room_Name, GCBID.ParameterName_Room_Number, GCBID.ParameterName_Host_Category,
            GCBID.ParameterName_Host_Family, GCBID.ParameterName_Host_Type, GCBID.ParameterName_Host_Mark, GCBID.ParameterName_Host_ID,
            GCBID.ParameterName_Functionality, ElementInfoCS.BID_PhaseParameterName, ElementInfoCS.BID_KeynoteParameterName
        };

        private readonly bool _allReadOnly;

        /// <summary>With allReadOnly no cell of the table may be edited.</summary>
        public ElementsToDataTable(bool allReadOnly)
        {
            _allReadOnly = allReadOnly;
        }

        /// <summary>
        /// The table of the elements, null when there are none given. allParameters gets every
        /// parameter found, commonParameters those every element has, groupingParameters the grouping
        /// fields; the two hidden columns are added to hiddenColumns. Type parameters count only with
        /// includeTypeParameters; elements of other documents than the first are read-only.
        /// </summary>
        public virtual DataTable BuildTable(List<ElementInfoCS> elements, HashSet<string> hiddenColumns,
            ref Dictionary<string, ParameterInfo> allParameters, ref Dictionary<string, ParameterInfo> commonParameters,
            List<Document> documents, bool includeTypeParameters, bool includeGroupingFields,
            ref Dictionary<string, ParameterInfo> groupingParameters)
        {
            if (elements == null)
                return null;
            DataTable table = new DataTable("Elements");
            table.Columns.Add(GCBID.BidBrowserField_ZALTEZAElementHid, typeof(object));
            table.Columns.Add(GCBID.ZALTEZAElementHIDParameters_ParameterName, typeof(object));
            if (hiddenColumns != null)
            {
                hiddenColumns.Add(GCBID.BidBrowserField_ZALTEZAElementHid);
                hiddenColumns.Add(GCBID.ZALTEZAElementHIDParameters_ParameterName);
            }
            if (includeGroupingFields)
            {
                foreach (string field in GroupingFields)
                {
                    table.Columns.Add(field, typeof(string));
                    groupingParameters[field] = new ParameterInfo(field, StorageType.String, "globalCaption" + field.Replace(" ", ""));
                }
            }

            Document mainDocument = documents != null && documents.Count > 0 ? documents[0] : null;
            List<Dictionary<string, Parameter>> elementParameters = new List<Dictionary<string, Parameter>>();
            HashSet<string> common = null;
            foreach (ElementInfoCS info in elements)
            {
                Dictionary<string, Parameter> parameters = GetParameters(info.Element, includeTypeParameters);
                elementParameters.Add(parameters);
                foreach (KeyValuePair<string, Parameter> parameter in parameters)
                {
                    if (!allParameters.ContainsKey(parameter.Key))
                        allParameters[parameter.Key] = new ParameterInfo(parameter.Value, parameter.Value.Element.Id.Equals(info.Element.Id));
                }
                if (common == null)
                    common = new HashSet<string>(parameters.Keys);
                else
                    common.IntersectWith(parameters.Keys);
                if (mainDocument != null && info.Element != null && !info.Element.Document.Equals(mainDocument))
                    info.ReadOnly = true;
            }
            if (common != null)
            {
                foreach (string name in common)
                    commonParameters[name] = allParameters[name];
            }
            foreach (ParameterInfo parameter in allParameters.Values)
                AddColumn(table, parameter);

            for (int index = 0; index < elements.Count; index++)
            {
                DataRow row = table.NewRow();
                FillRow(row, elements[index], elementParameters[index], table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
                table.Rows.Add(row);
            }
            return table;
        }

        /// <summary>Adds the column of a parameter, typed by its storage type, unless the table has it.</summary>
        public static void AddColumn(DataTable table, ParameterInfo parameter)
        {
            if (table.Columns.Contains(parameter.Name))
                return;
            Type type = parameter.StorageType == StorageType.Double ? typeof(double)
                : parameter.StorageType == StorageType.Integer ? typeof(int) : typeof(string);
            table.Columns.Add(parameter.Name, type);
        }

        /// <summary>The element's parameters by name, its own before its type's (those with includeTypeParameters).</summary>
        public static Dictionary<string, Parameter> GetParameters(Element element, bool includeTypeParameters)
        {
            Dictionary<string, Parameter> parameters = new Dictionary<string, Parameter>();
            if (element == null)
                return parameters;
            foreach (Parameter parameter in element.Parameters)
            {
                if (parameter.Definition != null && !parameters.ContainsKey(parameter.Definition.Name))
                    parameters.Add(parameter.Definition.Name, parameter);
            }
            Element type = includeTypeParameters ? element.GetObjectTypeAsElement() : null;
            if (type != null)
            {
                foreach (Parameter parameter in type.Parameters)
                {
                    if (parameter.Definition != null && !parameters.ContainsKey(parameter.Definition.Name))
                        parameters.Add(parameter.Definition.Name, parameter);
                }
            }
            return parameters;
        }

        /// <summary>Writes the row's columns named in columns: the element info, the editable parameter names, grouping fields and parameter values.</summary>
        public void FillRow(DataRow row, ElementInfoCS info, Dictionary<string, Parameter> parameters, IEnumerable<string> columns)
        {
            HashSet<string> editable = new HashSet<string>();
            if (!_allReadOnly && !info.ReadOnly)
            {
                foreach (KeyValuePair<string, Parameter> parameter in parameters)
                {
                    if (!parameter.Value.IsReadOnly && parameter.Value.StorageType != StorageType.ElementId && parameter.Value.StorageType != StorageType.None)
                        editable.Add(parameter.Key);
                }
            }
            foreach (string column in columns)
            {
                object value;
                Parameter parameter;
                if (column == GCBID.BidBrowserField_ZALTEZAElementHid)
                    value = info;
                else if (column == GCBID.ZALTEZAElementHIDParameters_ParameterName)
                    value = editable;
                else if (parameters.TryGetValue(column, out parameter))
                    value = GetValue(parameter);
                else if (GroupingFields.Contains(column))
                    value = GetFieldValue(info, column);
                else
                    value = null;
                row[column] = value ?? DBNull.Value;
            }
        }

        /// <summary>The value of a grouping field for the element (a host field reads the host).</summary>
        public static string GetFieldValue(ElementInfoCS info, string field)
        {
            if (field == GCBID.ParameterName_Host_Category)
                return info.HostElement != null && info.HostElement.Category != null ? info.HostElement.Category.Name : null;
            string value = ElementInfoCS.GetValueString(info, field, null);
            return string.IsNullOrEmpty(value) ? null : value;
        }

        /// <summary>A parameter's value as the table holds it.</summary>
        public static object GetValue(Parameter parameter)
        {
            if (parameter == null || !parameter.HasValue)
                return null;
            switch (parameter.StorageType)
            {
                case StorageType.Double:
                    return MyUnit.CovertFromApiWithRounding(parameter);
                case StorageType.Integer:
                    return parameter.AsInteger();
                case StorageType.String:
                    return parameter.AsString();
                case StorageType.ElementId:
                    Element element = parameter.Element.Document.GetElement(parameter.AsElementId());
                    return element == null ? null : element.Name;
            }
            return null;
        }
    }
}
