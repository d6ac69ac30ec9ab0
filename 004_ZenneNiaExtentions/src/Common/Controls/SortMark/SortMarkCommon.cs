/*
 * Helpers that feed the sort-mark workflow. They find a category from the current selection,
 * collect a category's instance elements, and create the shared text parameter used for element
 * data. The largest helper turns a DataGridView selection into a category, a parameter name and an
 * element list. It reads element ids from each row's "Id" cell. It keeps the selected column's
 * name only while every element's value in that column is a writable string parameter. Otherwise
 * it takes the name returned by the text-parameter lookup for "SortMark".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementUtils;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.Controls.SortMark
{
    public class SortMarkCommon
    {
        /// <summary>
        /// Returns the category of the last selected element that has one. For a selection of a
        /// wall then a beam, the beam's category is returned. The result is null when nothing with
        /// a category is selected.
        /// </summary>
        public static Category GetCategoryFromSelectedElement(UIDocument doc)
        {
            Category ctgr = null;

            foreach (Element elem in doc.Selection.Elements)
            {
                if (elem.Category != null)
                {
                    ctgr = elem.Category;
                }
            }
            return ctgr;
        }


        /// <summary>
        /// Collect all element by builtInCategory
        /// </summary>
        /// <param name="doc">Document</param>
        /// <param name="category">Revit category</param>
        /// <returns>List of Element</returns>
        public static List<Element> GetElementsByCategory(Document doc, Category category)
        {
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            // WhereElementIsNotElementType keeps only instances, so family and type definitions of
            // the category are excluded.
            List<Element> elementList = (collector.OfCategoryId(category.Id).WhereElementIsNotElementType().ToElements()) as List<Element>;

            return elementList;
        }

        /// <summary>
        /// Same collection as the overload above, but keyed by a BuiltInCategory value instead of a
        /// Category object.
        /// </summary>
        public static List<Element> GetElementsByCategory(Document doc, BuiltInCategory category)
        {
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            List<Element> elementList = (collector.OfCategory(category).WhereElementIsNotElementType().ToElements()) as List<Element>;

            return elementList;
        }

        /// <summary>
        /// Creates the element data shared parameter in the Sort Mark group,
        /// bound to every category that allows bound parameters.
        /// </summary>
        /// <param name="app"></param>
        public static void CreateSharedParameters(SMConfig config, UIApplication app)
        {
            Autodesk.Revit.DB.Categories ctgrs = app.ActiveUIDocument.Document.Settings.Categories;
            CategorySet cs0 = new CategorySet();

            // Every BuiltInCategory value is tried. Values the document's category table cannot
            // resolve throw, and the exception is swallowed, so those values are simply skipped.
            // Only categories that allow bound parameters enter the set.
            foreach (BuiltInCategory baseCtgry in Enum.GetValues(typeof(BuiltInCategory)))
            {
                try
                {
                    Category cat0 = ctgrs[baseCtgry];
                    if (cat0 != null && cat0.AllowsBoundParameters)
                    {
                        cs0.Insert(cat0);
                    }
                }
                catch
                {
                }
            }

            Dictionary<string, SharedParameters.Definition> definitions = new Dictionary<string, SharedParameters.Definition>();
            // A text parameter named by SMConfig.ElementDataParameterName, bound to all collected
            // categories and given no built-in parameter group.
            SharedParameters.Definition definitionElementData = new SharedParameters.Definition(SMConfig.ElementDataParameterName, ParameterType.Text, cs0, BuiltInParameterGroup.INVALID, false, false);
            definitions.Add(SMConfig.ElementDataParameterName, definitionElementData);
            SharedParameters.CreateSharedParametersNew(app.ActiveUIDocument.Document, "T4R_SharedParameters.txt", SortMarkGlobalParameters.SortMarkSharedParameterGroup, definitions, false, true, false, false, false, false);
        }


        /// <summary>
        /// Branches are tried in order: a single cell, then one row or cells on one row, then cells
        /// in one column, then rows or cells spread across rows and columns. Any exception returns
        /// false. category is only overwritten, never cleared, so a non-null value passed in
        /// survives when no element supplies one. Returning true requires a resolved category.
        /// </summary>
        public static bool SortMarkGetDataFromDataGrid(ref Category category, ref string parameterName, ref List<Element> elements, ref System.Windows.Forms.DataGridView dg, Document doc)
        {
            try
            {
                // A single cell uses its column's Name (not its header text) as the candidate
                // parameter.
                if (dg.SelectedCells.Count == 1)
                {
                    bool error = false;
                    Element elem = null;
                    elements = new List<Element>();

                    parameterName = dg.Columns[dg.SelectedCells[0].ColumnIndex].Name;
                    // The row's "Id" cell is expected to hold an integer element id.
                    elem = CollectorUtils.GetElement(doc, (int)dg.Rows[dg.SelectedCells[0].RowIndex].Cells["Id"].Value);
                    if (elem.Category != null)
                    {
                        category = elem.Category;
                    }
                    StorageType type = StorageType.None;
                    if (elem != null)
                    {
                        Parameter param = ParameterUtils.GetParameter(elem, parameterName);
                        if (param != null)
                        {
                            // The error flag is set when the parameter does not store a string or
                            // is read-only. On error the column is replaced by the lookup
                            // parameter below.
                            if (param.StorageType != StorageType.String)
                            {
                                error = true;
                            }
                            if (type == StorageType.None)
                            {
                                type = param.StorageType;
                            }
                            if (param.StorageType != type)
                            {
                                error = true;
                            }
                            // The element is added in both branches. Read-only only marks the
                            // selection as an error, so the element is still numbered under the
                            // fallback parameter.
                            if (!(param.IsReadOnly))
                            {
                                category = elem.Category;
                                elements.Add(elem);
                            }
                            else
                            {
                                elements.Add(elem);
                                error = true;
                            }
                        }
                    }
                    if (category != null)
                    {
                        // Both outcomes return true. The only difference is whether parameterName
                        // is replaced by the lookup result.
                        if (error)
                        {
                            parameterName = InstaceTextParametersGetter.GetTextParameter(doc, category, "SortMark", null, 0, 0);
                            return true;
                        }
                        else
                        {
                            return true;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (dg.SelectedRows.Count == 1 || DgvUtils.IsSelectedCellsOnSameRow(dg.SelectedCells))
                {
                    Element elem = null;
                    elements = new List<Element>();

                    // Only the row of the first selected cell is read.
                    elem = CollectorUtils.GetElement(doc, (int)dg.Rows[dg.SelectedCells[0].RowIndex].Cells["Id"].Value);
                    if (elem.Category != null)
                    {
                        category = elem.Category;
                        elements.Add(elem);
                    }

                    if (category != null)
                    {
                        parameterName = InstaceTextParametersGetter.GetTextParameter(doc, category, "SortMark", null, 0, 0);
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (DgvUtils.IsSelectedCellsOnSameColumn(dg.SelectedCells))
                {
                    Element elem = null;
                    bool error = false;
                    elements = new List<Element>();
                    // support the selecting of parameters from multiple elements.
                    parameterName = dg.Columns[dg.SelectedCells[0].ColumnIndex].Name;
                    List<DataGridViewRow> selectedrows = DgvUtils.GetSelectedRows(dg);
                    foreach (DataGridViewRow row in selectedrows)
                    {
                        elem = CollectorUtils.GetElement(doc, (int)row.Cells["Id"].Value);

                        if (elem.Category != null)
                        {
                            if (category == null)
                            {
                                category = elem.Category;
                            }
                            else if (category.Id != elem.Category.Id)
                            {
                                return false;
                            }
                        }
                        // type restarts for each row, so each parameter is compared only with
                        // itself. The error flag accumulates across rows, so one non-string or
                        // read-only value switches the whole selection to the lookup parameter.
                        StorageType type = StorageType.None;
                        if (elem != null)
                        {
                            Parameter param = ParameterUtils.GetParameter(elem, parameterName);
                            if (param != null)
                            {
                                if (param.StorageType != StorageType.String)
                                {
                                    error = true;
                                }
                                if (type == StorageType.None)
                                {
                                    type = param.StorageType;
                                }
                                if (param.StorageType != type)
                                {
                                    error = true;
                                }
                                if (!(param.IsReadOnly))
                                {
                                    category = elem.Category;
                                    elements.Add(elem);
                                }
                                else
                                {
                                    elements.Add(elem);
                                    error = true;
                                }
                            }
                        }
                    }

                    if (category != null)
                    {
                        if (error)
                        {
                            parameterName = InstaceTextParametersGetter.GetTextParameter(doc, category, "SortMark", null, 0, 0);
                            return true;
                        }
                        else
                        {
                            return true;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (dg.SelectedRows.Count > 1 || DgvUtils.IsSelectedCellsOnSameRow(dg.SelectedCells)==false)
                {
                    // support the selecting of parameters from multiple rows.
                    Element elem = null;
                    elements = new List<Element>();

                    List<DataGridViewRow> selectedrows = DgvUtils.GetSelectedRows(dg);
                    foreach (DataGridViewRow row in selectedrows)
                    {
                        elem = CollectorUtils.GetElement(doc, (int)row.Cells["Id"].Value);

                        if (elem.Category != null)
                        {
                            elements.Add(elem);
                            if (category == null)
                            {
                                category = elem.Category;
                            }
                            else if (category.Id != elem.Category.Id)
                            {
                                return false;
                            }
                        }
                    }

                    if (category != null)
                    {
                        parameterName = InstaceTextParametersGetter.GetTextParameter(doc, category, "SortMark", null, 0, 0);
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch
            {
                return false;
            }

            // Reached only when no branch matched or returned.
            return false;
        }

    }
}
