/*
 * Collects report lines in one shared static DataTable and shows them in a FormShowData dialog.
 * Init builds the table with a LogData text column plus optional Element, Element[] or
 * List<Element> columns, and each WriteLine overload creates the table itself when it is null,
 * then appends a row. IsInitialized and HasEntries let callers check the table. Show and
 * ShowLoggerWithElementSelection display it only when it has rows, and Dispose drops it so the
 * next write starts a fresh log. LoggerDataGrid_SelectionChanged can be passed as the grid
 * selection handler to select logged elements, and SetParameterValueWithLogger records failed
 * parameter writes in the same table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common
{
    public static class Logger
    {
        private static string columnName_LogData = "LogData";
        /// <summary>
        /// Column names are exposed read-only so grid handlers such as
        /// LoggerDataGrid_SelectionChanged look up columns by the same names the table was built
        /// with.
        /// </summary>
        public static string ColumnName_LogData
        {
            get { return columnName_LogData; }

        }

        private static string columnName_ElementArray = "ElementArray";
        public static string ColumnName_ElementArray
        {
            get { return columnName_ElementArray; }
        }

        private static string columnName_ElementList = "ElementList";
        public static string ColumnName_ElementList
        {
            get { return columnName_ElementList; }

        }

        private static string columnName_ElementObject = "ElementObject";
        public static string ColumnName_ElementObject
        {
            get { return columnName_ElementObject; }
        }
        /// <summary>
        /// The one log table shared by every caller; null until Init or the first WriteLine, and
        /// set back to null by Dispose, so entries from different callers accumulate together until
        /// then.
        /// </summary>
        private static DataTable data;

        /// <summary>
        /// Replaces any existing table, discarding earlier rows. With all flags false only the text
        /// column exists; each flag adds one typed column in the order Element, Element[],
        /// List&lt;Element&gt;, and positional values passed to Rows.Add fill columns in that
        /// order.
        /// </summary>
        public static void Init(bool withElements = false, bool withElementsArray = false, bool withElementsList = false)
        {
            try
            {
                data = new DataTable();
                data.Columns.Add(columnName_LogData);

                if (withElements)
                {
                    data.Columns.Add(columnName_ElementObject, typeof(Autodesk.Revit.DB.Element));
                }

                if (withElementsArray)
                {
                    data.Columns.Add(columnName_ElementArray, typeof(Autodesk.Revit.DB.Element[]));
                }

                if (withElementsList)
                {
                    data.Columns.Add(columnName_ElementList, typeof(List<Autodesk.Revit.DB.Element>));
                }
            }
            catch (Exception exc)
            {
                // The table is assigned before the columns are added, so after a failure it keeps
                // only the columns added so far; the error goes to debug output only.
                DebugUtils.WriteLine(" Init() ", exc);
            }
        }

        /// <summary>
        /// True as soon as the table exists, even with no rows; HasEntries adds the row check.
        /// </summary>
        public static bool IsInitialized()
        {
            try
            {
                if (data != null)
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        public static bool HasEntries()
        {
            bool result = true;
            try
            {
                // A null table and a table with zero rows both count as having no entries.
                if (data == null || (data != null && data.Rows.Count == 0))
                {
                    result = false;
                }
            }
            catch
            {
            }

            return result;
        }

        public static void Dispose()
        {
            try
            {
                if (data != null)
                {
                    data.Dispose();
                }

                // Clearing the reference makes the next Init or WriteLine build a new table, and
                // the hide-message flag is reset so it does not carry over into the next report.
                data = null;
                HideMessageInShowDataForm = false;
                GC.Collect();
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" Dispose() ", exc);
            }
        }

        public static void WriteLine(string text)
        {
            try
            {
                // Init with no flags gives a single text column. If an element overload created
                // the table first, this row's element cell is left empty, because Rows.Add fills
                // only as many columns as values are given.
                if (data == null)
                {
                    Init();
                }

                data.Rows.Add(text);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" WriteLine(string item) ", exc);
            }
        }

        public static void WriteLine(string text, Autodesk.Revit.DB.Element[] elements)
        {
            try
            {
                // A two-column table is built only when none exists. If the table was created
                // earlier with another layout, the array lands in whatever the second column is,
                // and a missing column or a type mismatch makes Rows.Add throw, so the row is lost
                // apart from the debug message.
                if (data == null)
                {
                    data = new DataTable();
                    data.Columns.Add(columnName_LogData);
                    data.Columns.Add(columnName_ElementArray, typeof(Autodesk.Revit.DB.Element[]));
                }

                data.Rows.Add(text, elements);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine("  WriteLine(string text, Element[] elements)  ", exc);
            }
        }

        public static void WriteLine(string text, List<Autodesk.Revit.DB.Element> elements)
        {
            try
            {
                // Same lazy creation as the array overload, but the second column holds a
                // List<Element>.
                if (data == null)
                {
                    data = new DataTable();
                    data.Columns.Add(columnName_LogData);
                    data.Columns.Add(columnName_ElementList, typeof(List<Autodesk.Revit.DB.Element>));
                }

                data.Rows.Add(text, elements);
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine("  WriteLine(string text, Element[] elements)  ", exc);
            }
        }

        public static void WriteLine(string text, Autodesk.Revit.DB.Element element)
        {
            try
            {
                // This layout gives the ElementObject column that LoggerDataGrid_SelectionChanged
                // needs to select logged elements.
                if (data == null)
                {
                    data = new DataTable();
                    data.Columns.Add(columnName_LogData);
                    data.Columns.Add(columnName_ElementObject, typeof(Autodesk.Revit.DB.Element));
                }

                data.Rows.Add(text, element);
                
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine("  WriteLine(string text, Element[] elements)  ", exc);
            }
        }

        /// <summary>
        /// Read by the caption-taking Show overload; set by Show(bool) and cleared by Dispose.
        /// </summary>
        public static bool HideMessageInShowDataForm = false;

        /// <summary>
        /// Runs on the configured form just before ShowDialog in ShowLoggerWithElementSelection
        /// only; the default does nothing.
        /// </summary>
        public static Action<FormShowData> BeforeShow = (x) => { };

        public static void ShowLoggerWithElementSelection(string captionForm, EventHandler showElementOnSelectionEventHandler)
        {
            // The localized report caption is appended before the try, for example a caption
            // "Walls" becomes "Walls " followed by that text.
            captionForm = captionForm + " " +
                Localization.GetString("globalCaptionReport");

            try
            {
                if (data != null)
                {
                    // Nothing is shown when the table is null or empty.
                    if (data.Rows.Count > 0)
                    {
                        var formShowData =
                           new FormShowData(data.DefaultView, captionForm, DataGridViewSelectionMode.FullRowSelect, true, new bool[] { true, false });

                        formShowData.dataGrid.ColumnHeadersVisible = false;
                        formShowData.dataGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;

                        formShowData.SetFormLocationByMouse = false;
                        formShowData.StartPosition = FormStartPosition.CenterScreen;

                        if (showElementOnSelectionEventHandler != null)
                        {
                            // The handler gets the DataGridView as sender, which is what
                            // LoggerDataGrid_SelectionChanged casts to.
                            formShowData.dataGrid.SelectionChanged += showElementOnSelectionEventHandler;
                        }

                        BeforeShow(formShowData);

                        // ShowDialog blocks until the form closes; the table is not cleared
                        // afterwards, so a later Show repeats the same rows unless Dispose runs
                        // first.
                        formShowData.ShowDialog();
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" Show(stri2ng captionForm) ", exc);
            }
        }

        public static void Show(string captionForm, EventHandler shownEventHandler = null, FormClosingEventHandler formClosingEventHandler = null,
            EventHandler showElementOnSelectionEventHandler = null)
        {
            try
            {
                if (data != null)
                {
                    if (data.Rows.Count > 0)
                    {
                        FormShowData formShowData = null;
                        // The bool array argument is passed only when the table has the
                        // List<Element> column.
                        if (!data.Columns.Contains(ColumnName_ElementList))
                        {
                            formShowData =
                                        new FormShowData(
                                            data.DefaultView,
                                            captionForm,
                                            DataGridViewSelectionMode.FullRowSelect, true);
                        }
                        else
                        {
                            formShowData =
                                        new FormShowData(
                                            data.DefaultView,
                                            captionForm,
                                            DataGridViewSelectionMode.FullRowSelect,
                                            true,
                                            new bool[] { true, false });
                        }

                        formShowData.dataGrid.ColumnHeadersVisible = false;
                        formShowData.SetFormLocationByMouse = false;
                        formShowData.StartPosition = FormStartPosition.CenterScreen;
                        if (showElementOnSelectionEventHandler != null)
                        {
                            formShowData.dataGrid.SelectionChanged +=
                                showElementOnSelectionEventHandler;
                        }

                        if (shownEventHandler != null)
                        {
                            formShowData.Shown += shownEventHandler;
                        }

                        if (formClosingEventHandler != null)
                        {
                            formShowData.FormClosing += formClosingEventHandler;
                        }

                        // HideMessage is only ever switched on here, never forced off.
                        if(HideMessageInShowDataForm)
                        {
                            formShowData.HideMessage = true;
                        }

                        formShowData.ShowDialog();
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" Show(stri2ng captionForm) ", exc);
            }
        }

        /// <summary>
        /// The flag stays set after the dialog closes, until Dispose or another call of this
        /// overload changes it.
        /// </summary>
        public static void Show(bool hideMessageInShowDataForm = false)
        {
            HideMessageInShowDataForm = hideMessageInShowDataForm;
            Logger.Show(Localization.GetString("globalCaptionReport"));
        }

        /// <summary>
        /// Show Element by Selection in DataGridView
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public static void LoggerDataGrid_SelectionChanged(object sender, EventArgs e)
        {
            try
            {
                var dataGrid = sender as DataGridView;
                // Acts only when the grid has the ElementObject column, that is, when the log was
                // built with Init(withElements: true) or by the single-Element WriteLine.
                if (dataGrid != null && dataGrid.Columns.Contains(ColumnName_ElementObject))
                {
                    List<DataGridViewRow> selectedRows = DgvUtils.GetSelectedRows(dataGrid);
                    if (selectedRows != null && selectedRows.Count > 0)
                    {
                        List<Autodesk.Revit.DB.Element> elementList = new List<Autodesk.Revit.DB.Element>();
                        foreach (DataGridViewRow selectedRow in selectedRows)
                        {
                            try
                            {
                                // Rows whose cell is empty or holds no Element are skipped, and an
                                // exception on one row does not stop the others.
                                var element = selectedRow.Cells[ColumnName_ElementObject].Value as Autodesk.Revit.DB.Element;
                                if (element != null)
                                {
                                    var elId = element.Id;
                                    elementList.Add(element);
                                }
                            }
                            catch
                            {
                            }
                        }

                        // ShowAndSelectElements is called only when at least one element was
                        // collected.
                        if (elementList != null && elementList.Count > 0)
                        {
                            ViewUtils.ShowAndSelectElements(elementList);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns Parameter.Set's own result when it does not throw, so a false return without an
        /// exception is not logged. When Set throws, a line with the element id, parameter name and
        /// exception message is added to the shared log and false is returned.
        /// </summary>
        public static bool SetParameterValueWithLogger(Autodesk.Revit.DB.Parameter p, string value)
        {
            string error = string.Empty;
            try
            {
                return p.Set(value);
            }
            catch (Exception exc)
            {
                error = exc.Message;
            }

            if (!string.IsNullOrWhiteSpace(error))
            {
                try
                {
                    // Building the message reads p.Element and p.Definition; if either throws, the
                    // log line is silently dropped.
                    ZenneNia.Extentions.Common.Logger.WriteLine(
                        string.Format("Element  with ID - '{0}', parameter '{1}' set error occured : {2}",
                        p.Element.Id, p.Definition.Name, error));
                }
                catch
                {
                }
            }

            return false;
        }
    }

}
