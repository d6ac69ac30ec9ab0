using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Controls.SortMark
{
    /// <summary>
    /// The parameters of a category's elements, as lists and as a pick list where the user chooses the
    /// parameter a command writes to. Names are the parameters' definition names; the first element
    /// that has a parameter of a name gives its information.
    /// </summary>
    public static class InstaceTextParametersGetter
    {
        public static string tools4RevitSharedFile = SharedParameters.tools4RevitSharedFile;

        /// <summary>
        /// The instance parameters of the category's elements of the given type: read-only ones only
        /// with includeReadOnly, user-defined (project and shared) ones with includeUserDefined and
        /// built-in ones with includeBuiltIn.
        /// </summary>
        public static Dictionary<string, ParameterInfo> GetAllVisibleInstanceParameters(Document document, Category category, ParameterType parameterType,
            bool includeReadOnly, bool includeUserDefined, bool includeBuiltIn)
        {
            return Collect(document, category, false, p => p.Definition.ParameterType == parameterType && (includeReadOnly || !p.IsReadOnly)
                && (IsBuiltIn(p) ? includeBuiltIn : includeUserDefined));
        }

        /// <summary>
        /// The instance parameters of the category's elements with the storage type, as formula operands
        /// (name and information).
        /// </summary>
        public static List<KeyValuePair<string, object>> GetAllVisibleInstanceParametersCalculateValue(Document document, Category category, StorageType storageType)
        {
            return Collect(document, category, false, p => p.StorageType == storageType)
                .Select(pair => new KeyValuePair<string, object>(pair.Key, pair.Value)).ToList();
        }

        /// <summary>
        /// The parameters of the category's elements with the storage type; with includeTypeParameters
        /// also those of their types (an instance parameter wins over a type parameter of its name).
        /// </summary>
        public static Dictionary<string, ParameterInfo> GetAllVisibleParametersInfoForCalculateValue(Document document, Category category, StorageType storageType,
            bool includeTypeParameters = false)
        {
            return Collect(document, category, includeTypeParameters, p => p.StorageType == storageType);
        }

        /// <summary>
        /// Lets the user pick a writable instance parameter of the type; "" when cancelled or when the
        /// category has none.
        /// </summary>
        public static string GetAllVisibleNotReadOnlyParameters(Document document, Category category, string defaultName, ParameterType parameterType, string caption)
        {
            return GetParameter(document, category, defaultName, parameterType, caption);
        }

        /// <summary>
        /// Lets the user pick a writable text instance parameter.
        /// </summary>
        public static string GetTextParameter(Document document, Category category, string defaultName, string caption, int x, int y)
        {
            return GetParameter(document, category, defaultName, ParameterType.Text, caption, x, y);
        }

        /// <summary>
        /// Lets the user pick an instance parameter of the category's elements of the given type
        /// (read-only and built-in ones only when asked for), defaultName preselected; the dialog opens
        /// at (x, y), or at the mouse when both are 0. Returns the parameter's name, or "" when cancelled
        /// or when the category has none.
        /// </summary>
        public static string GetParameter(Document document, Category category, string defaultName, ParameterType parameterType, string caption = "",
            int x = 0, int y = 0, bool includeReadOnly = false, bool includeBuiltIn = false)
        {
            Dictionary<string, ParameterInfo> parameters = GetAllVisibleInstanceParameters(document, category, parameterType, includeReadOnly, true, includeBuiltIn);
            if (parameters.Count == 0)
                return "";

            DataTable table = new DataTable();
            table.Columns.Add("Name", typeof(string));
            table.Columns.Add("Parameter", typeof(object));
            foreach (KeyValuePair<string, ParameterInfo> pair in parameters.OrderBy(pair => pair.Key))
                table.Rows.Add(pair.Key, pair.Value);
            int selected = System.Math.Max(0, table.Rows.IndexOf(table.Select().FirstOrDefault(row => (string)row["Name"] == defaultName)));

            if (string.IsNullOrEmpty(caption))
                caption = Localization.GetString("SelectParameterForm");
            Point? location = x == 0 && y == 0 ? (Point?)null : new Point(x, y);
            using (FormShowData form = new FormShowData(table.DefaultView, caption, DataGridViewSelectionMode.FullRowSelect, new[] { true, false }, new[] { 300 },
                new[] { Localization.GetString("globalCaptionParameterName") + " [" + parameterType + "]" }, selected, null, location))
            {
                form.dataGrid.MultiSelect = false;
                form.ShowDataCellDoubleClick += FormShowData_CellDoubleClick;
                if (form.ShowDialog() != DialogResult.OK || form.dataGrid.SelectedRows.Count == 0)
                    return "";
                return (string)form.dataGrid.SelectedRows[0].Cells["Name"].Value;
            }
        }

        /// <summary>
        /// A double click on a row of a pick list accepts it.
        /// </summary>
        public static void FormShowData_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            Form form = sender as Form;
            if (form != null && e.RowIndex >= 0)
            {
                form.DialogResult = DialogResult.OK;
                form.Close();
            }
        }

        private static bool IsBuiltIn(Parameter parameter)
        {
            InternalDefinition definition = parameter.Definition as InternalDefinition;
            return definition != null && definition.BuiltInParameter != BuiltInParameter.INVALID;
        }

        private static Dictionary<string, ParameterInfo> Collect(Document document, Category category, bool includeTypeParameters, System.Func<Parameter, bool> fits)
        {
            Dictionary<string, ParameterInfo> result = new Dictionary<string, ParameterInfo>();
            if (document == null || category == null)
                return result;

            List<Element> instances = new FilteredElementCollector(document).OfCategoryId(category.Id).WhereElementIsNotElementType().ToList();
            Add(result, instances, true, fits);
            if (includeTypeParameters)
            {
                List<Element> types = instances.Select(e => document.GetElement(e.GetTypeId())).Where(t => t != null).GroupBy(t => t.Id.IntegerValue).Select(g => g.First()).ToList();
                Add(result, types, false, fits);
            }
            return result;
        }

        private static void Add(Dictionary<string, ParameterInfo> result, IEnumerable<Element> elements, bool instance, System.Func<Parameter, bool> fits)
        {
            foreach (Element element in elements)
            {
                foreach (Parameter parameter in element.Parameters)
                {
                    string name = parameter.Definition.Name;
                    if (!string.IsNullOrEmpty(name) && !result.ContainsKey(name) && fits(parameter))
                        result[name] = new ParameterInfo(parameter, instance);
                }
            }
        }
    }
}
