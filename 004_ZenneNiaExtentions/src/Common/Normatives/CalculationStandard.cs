/*
 * Resolves which normatives library subfolder a project uses and can store that choice in the
 * project. The choice is a folder name kept in the "Calculation Standard" text parameter on
 * Project Information. GetDirectory reads it, can return it directly, and otherwise lists the
 * library's subfolders in a dialog with the stored name preselected. A confirmed single selection
 * is returned and, when requested, written back after the shared parameter has been created. The
 * name read last is kept in a static field that the dialog's after-shown handler uses, so the read
 * must happen before the dialog opens.
 */
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Forms;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
namespace ZenneNia.Extentions.Common.Normatives
{
    public class CalculationStandard
    {
        /// <summary>
        /// The same name is used to read the parameter, to define the shared parameter and to write
        /// the chosen value.
        /// </summary>
        public static string CalculationStandard_ParameterName = "Calculation Standard";
        private static string _subFolder = GlobalConstantsBid.Global_Normatives;
        /// <summary>
        /// Set by each GetDirectory call and read by GetDirectory_FormAfterShown to preselect a
        /// row. Because the field is static, every caller shares it.
        /// </summary>
        private static string _defaultNormative = null;

        /// <summary>
        /// Appends the normatives subfolder name to libraryPath. It returns null, after logging, if
        /// Path.Combine throws, for example on a null argument.
        /// </summary>
        public static string GetNormativeLibraryPath(string libraryPath)
        {
            try
            {
                var path = Path.Combine(libraryPath, _subFolder);

                return path;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetNormativeLibraryPath(Document document, string libraryPath)  ", ex);
            }

            return null;
        }

        /// <summary>
        /// Always opens the chooser dialog and writes the choice to Project Information. It returns
        /// true only when a folder was picked; cancel, no single selection or an error gives false.
        /// </summary>
        public static bool SetDirectory(Document document, string libraryPathNormatives)
        {
            try
            {
                string path = GetDirectory(document, libraryPathNormatives, false, true);

                if (path != null)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" SetDirectory(Document document, string libraryPathNormatives)  ", ex);
            }

            return false;
        }

        /// <summary>
        /// getOnlyExisting is passed as false, so this overload can show the dialog.
        /// </summary>
        public static string GetDirectory(Document document, string libraryPathNormatives, bool returnProjectInformation, bool writeProjectInformation)
        {
            return GetDirectory(document, libraryPathNormatives, returnProjectInformation, writeProjectInformation, false);
        }

        public static string GetDirectory(Document document, string libraryPathNormatives, bool returnProjectInformation, bool writeProjectInformation, bool getOnlyExisting)
        {
            try
            {
                // Reset first, so that a document without the parameter does not keep the previous
                // call's name for the handler to preselect.
                _defaultNormative = null;

                Parameter parameter = ParameterUtils.GetParameter(document.ProjectInformation, CalculationStandard_ParameterName);

                if (parameter != null)
                {
                    _defaultNormative = parameter.AsString();
                }

                // With returnProjectInformation true, a stored name skips everything that follows,
                // including the dialog. An empty string counts as stored, because only null is
                // tested.
                if (returnProjectInformation)
                {
                    if (_defaultNormative != null)
                    {
                        return _defaultNormative;
                    }
                }

                // getOnlyExisting stops here. A stored name is returned only when
                // returnProjectInformation is also true: with both set the result is the stored
                // name or null, and with returnProjectInformation false it is always null.
                if (getOnlyExisting)
                {
                    return null;
                }

                var directories = Directory.GetDirectories(libraryPathNormatives);

                var dataTable = new DataTable();
                dataTable.Columns.Add("Directories");

                foreach (var directory in directories)
                {
                    // Only the last path segment is listed and later returned, so callers get a
                    // folder name, not a full path.
                    var fileName = Path.GetFileName(directory);

                    // Folders whose names begin with an underscore are left out of the list.
                    if (fileName[0] == '_')
                    {
    
                    }
                    else
                    {
                        dataTable.Rows.Add(fileName);
                    }
                }

                // The dialog is given this sorted view, so folders appear in alphabetical order.
                dataTable.DefaultView.Sort = "Directories";

                GC.Collect();

                var formShowData = new FormShowData(dataTable.DefaultView,
                                                    "Project Data - Get Folder",
                                                    DataGridViewSelectionMode.FullRowSelect,
                                                    new bool[] { true },
                                                    new int[] { 250 },
                                                    new string[] { "Directories" },
                                                    1,
                                                    new System.Drawing.Size(350, 300),
                                                    null);

                // Preselection of the stored name happens in the after-shown handler, which uses
                // the _defaultNormative value read above.
                formShowData.ShowDataAfterShown += new EventHandler(GetDirectory_FormAfterShown);
                formShowData.ShowDialog();

                if (formShowData.DialogResult == DialogResult.OK)
                {
                    var rows = formShowData.dataGrid.SelectedRows;
                    // Exactly one selected row is required. Pressing OK with no row selected falls
                    // through to null.
                    if (rows != null && rows.Count == 1)
                    {
                        var normative = rows[0].Cells["Directories"].Value.ToString();

                        if (writeProjectInformation)
                        {
                            try
                            {
                                // Defines the Calculation Standard text parameter for the Project
                                // Information category before writing the chosen name. Any
                                // exception in this block is swallowed, so the name is still
                                // returned even if it could not be saved.
                                var parametersDefinitions = new Dictionary<string, Utilities.SharedParameters.Definition>();

                                var categoryes = new CategorySet();
                                categoryes.Insert(document.Settings.Categories[BuiltInCategory.OST_ProjectInformation]);

                                var itemCode = new Utilities.SharedParameters.Definition(CalculationStandard_ParameterName, ParameterType.Text, categoryes, true);
                                parametersDefinitions.Add(CalculationStandard_ParameterName, itemCode);

                                Utilities.SharedParameters.CreateSharedParametersNew(document,
                                                                                     "CalculationStandard.txt",
                                                                                     "CalculationStandard",
                                                                                     parametersDefinitions,
                                                                                     true,
                                                                                     false,
                                                                                     false,
                                                                                     false,
                                                                                     false,
                                                                                     false);

                                // The document is regenerated between creating the parameter and
                                // setting its value, and again after setting it.
                                DocumentRefreshUtils.RegenerateDocument(document);

                                ParameterUtils.SetParameterValue(document.ProjectInformation, CalculationStandard_ParameterName, normative);

                                DocumentRefreshUtils.RegenerateDocument(document);
                            }
                            catch
                            {
                            }
                        }

                        return normative;
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetDirectory()  ", ex);
            }

            return null;
        }

        /// <summary>
        /// Moves the grid's current cell to the first row whose Directories text equals the stored
        /// name exactly. It does nothing when no name was read or no row matches. A row whose value
        /// cannot be read is skipped by the inner catch.
        /// </summary>
        private static void GetDirectory_FormAfterShown(object sender, EventArgs e)
        {
            try
            {
                if (_defaultNormative != null)
                {
                    var form = sender as FormShowData;
                    if (form != null)
                    {
                        foreach (DataGridViewRow row in form.dataGrid.Rows)
                        {
                            try
                            {
                                string name = row.Cells["Directories"].Value.ToString();
                                if (name == _defaultNormative)
                                {
                                    form.dataGrid.CurrentCell = row.Cells["Directories"];
                                    break;
                                }
                            }
                            catch
                            { 
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetDirectory_FormAfterShown(object sender, EventArgs e)  ", ex);
            }

        }
    }
}
