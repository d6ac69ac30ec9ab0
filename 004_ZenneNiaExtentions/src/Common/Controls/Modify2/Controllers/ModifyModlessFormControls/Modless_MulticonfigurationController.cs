/*
 * Overrides the save, save-as, rename and delete actions of MultiConfigurationController2 for a
 * modeless form. Each named configuration is stored as a pair of files, a configuration file and a
 * category file, whose paths come from GetFiles. Saving copies the current working files
 * (_selectedParametersFileName and _groupingFileName, resolved through
 * ApplicationData.GetFileName) onto that pair, after ElementFilterSelected.SetConfigurationName
 * has been called with the working category file and the name. After each change the
 * saved-configuration combo box is rebuilt with SetSavedConfiguration and then
 * SetConfigurationControls. Delete ends by calling CloseDataRefresh, which refreshes the element
 * browser and reapplies its sort filter.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Utilities;
using TelveTor.DebugUtilities;
using TelveTor.Utilities;
using Tallenex.Mui;
using Localization = Tallenex.Mui.Localization;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls
{
    public class Modless_MulticonfigurationController:MultiConfigurationController2
    {

        public Modless_MulticonfigurationController(string ConfigurationFolder):base( ConfigurationFolder)
        {
         
        }

        /// <summary>
        /// Refreshes the browser's configuration first. The sort filter is reapplied only when the
        /// browser has a form controller and that controller has a sort filter controller, so a
        /// browser without either is skipped instead of throwing.
        /// </summary>
        public override void CloseDataRefresh()
        {
            _elementBrowser.RefreshConfiguration();
            if (_elementBrowser.FormMultiConfigurationController != null && 
                _elementBrowser.FormMultiConfigurationController.SortFilterController !=null )
            {
                _elementBrowser.FormMultiConfigurationController.SetSortFilter();
            }
        }

        /// <summary>
        /// If the dialog is cancelled, or returns an empty name, newConfigurationName stays null or
        /// empty and nothing is written.
        /// </summary>
        public override void SaveFileAs()
        {
            String newConfigurationName = null;

            FormGetValue fgv = new FormGetValue(_buttonSaveAs.Text, typeof(String), Localization.GetString("messageEnterConfigurationName"));
            SetSelectedValue(ref fgv);

            if (fgv.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                newConfigurationName = fgv.ReturnValue;
            }

            if (!String.IsNullOrEmpty(newConfigurationName))
            {
                String configurationFileName = null;
                String categoryFileName = null;
                GetFiles(newConfigurationName, out configurationFileName, out categoryFileName);

                // An existing configuration file means the name is already taken, so a warning is
                // shown and neither file of that pair is overwritten.
                if (File.Exists(configurationFileName))
                {
                    Utilities.MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001",newConfigurationName), System.Windows.Forms.MessageBoxIcon.Exclamation);
                }
                else
                {
                    String fromConfigurationFileName = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                    String fromCategoryFileName = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);


                    // The new name is passed with the working category file before the copy is
                    // made, and the in-memory filter takes the same name.
                    ElementFilterSelected.SetConfigurationName(fromCategoryFileName, newConfigurationName);
                    _elementFilterSelected.ConfigurationName = newConfigurationName;

                    InputOutputUtilities.CopyFile(fromConfigurationFileName, configurationFileName);
                    InputOutputUtilities.CopyFile(fromCategoryFileName, categoryFileName);

                    SerializeSortFilterController(newConfigurationName);

                    if (SortFilterController != null) SortFilterController.FromSelection = false;

                    // The handler is detached while the list is rebuilt so repopulating it does
                    // not run comboBoxSavedConfiguration_SelectedIndexChanged; it is reattached
                    // once SetConfigurationControls has finished.
                    _comboBoxSavedConfiguration.SelectedIndexChanged -= new EventHandler(comboBoxSavedConfiguration_SelectedIndexChanged);
                    SetSavedConfiguration(null, null);

                    SetConfigurationControls();
                    _comboBoxSavedConfiguration.SelectedIndexChanged += new EventHandler(comboBoxSavedConfiguration_SelectedIndexChanged);
                }
            }
        }

        /// <summary>
        /// Falls back to SaveFileAs when the combo box has fewer than two entries, or when the
        /// selected row's Value is DBNull, since then there is no named configuration to overwrite.
        /// If the selected item is not a DataRowView, nothing is saved.
        /// </summary>
        public override void SaveClick()
        {
            try
            {
                if (_comboBoxSavedConfiguration.Items.Count < 2)
                {
                    SaveFileAs();
                }
                else
                {

                    DataRowView dr = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                    if (dr != null)
                    {
                        if (dr["Value"] is DBNull)
                        {
                            SaveFileAs();
                        }
                        else
                        {
                            String configurationName = dr["Value"].ToString();
                            String configurationFileName = null;
                            String categoryFileName = null;
                            GetFiles(configurationName, out configurationFileName, out categoryFileName);
                            // The named pair is deleted first and then replaced by copies of the
                            // current working files.
                            InputOutputUtilities.DeleteFile(configurationFileName);
                            InputOutputUtilities.DeleteFile(categoryFileName);

                            String fromConfigurationFileName = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                            String fromCategoryFileName = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);

                            ElementFilterSelected.SetConfigurationName(fromCategoryFileName, configurationName);

                            InputOutputUtilities.CopyFile(fromConfigurationFileName, configurationFileName);
                            InputOutputUtilities.CopyFile(fromCategoryFileName, categoryFileName);

                            SerializeSortFilterController(_comboBoxSavedConfiguration.SelectedValue.ToString());


                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are only written to the debug log and not rethrown, so the caller
                // gets no failure signal.
                DebugUtils.WriteLine(" buttonSave_Click(object sender, EventArgs e)  ", ex);
            }
        }

        /// <summary>
        /// Works only when the list has more than one entry, and returns without change when the
        /// selected row's Value is DBNull.
        /// </summary>
        public override void RenameClick()
        {
            try
            {
                if (_comboBoxSavedConfiguration.Items.Count > 1)
                {
                    
                    String oldConfigurationName = null;
                    DataRowView dr = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                    if (dr["Value"] is DBNull) return;
                    oldConfigurationName = dr["Value"].ToString();

                    String newConfigurationName = null;

                    FormGetValue fgv = new FormGetValue(_buttonRename.Text, typeof(String), Localization.GetString("messageEnterConfigurationName"));
                    SetSelectedValue(ref fgv);
                    if (fgv.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        newConfigurationName = fgv.ReturnValue;
                    }

                    if (!String.IsNullOrEmpty(newConfigurationName))
                    {
                        String configurationFileName = null;
                        String categoryFileName = null;
                        GetFiles(newConfigurationName, out configurationFileName, out categoryFileName);
                        // A name whose file already exists is refused, unless it equals the old
                        // name ignoring case. For example, "Walls" to "WALLS" passes the check, so
                        // changing only the letter case is allowed.
                        if (File.Exists(configurationFileName) && !String.Equals(newConfigurationName, oldConfigurationName, StringComparison.OrdinalIgnoreCase))
                        {
                            Utilities.MessageBoxUtilities.ShowText(Localization.GetString("messageConfiguration001", newConfigurationName), System.Windows.Forms.MessageBoxIcon.Exclamation);
                            return;
                        }
                        // The files for the old name are deleted rather than moved, and the new
                        // pair is written from the current working files.
                        GetFiles(oldConfigurationName, out configurationFileName, out categoryFileName);
                        InputOutputUtilities.DeleteFile(configurationFileName);
                        InputOutputUtilities.DeleteFile(categoryFileName);

                        String fromConfigurationFileName = ApplicationData.GetFileName(_selectedParametersFileName, ApplicationData.FileExistsAction.None);
                        String fromCategoryFileName = ApplicationData.GetFileName(_groupingFileName, ApplicationData.FileExistsAction.None);

                        ElementFilterSelected.SetConfigurationName(fromCategoryFileName, newConfigurationName);

                        // GetFiles is called again because the out variables were overwritten with
                        // the old name's paths.
                        GetFiles(newConfigurationName, out configurationFileName, out categoryFileName);

                        InputOutputUtilities.CopyFile(fromConfigurationFileName, configurationFileName);
                        InputOutputUtilities.CopyFile(fromCategoryFileName, categoryFileName);

                        if (SortFilterController != null)
                        {
                            // The sort filter data is renamed only when singleCategory is set.
                            // Otherwise any sort filter stored under the old name is left as it
                            // is.
                            if (!String.IsNullOrEmpty(singleCategory))
                                SortFilterController.Rename(singleCategory, oldConfigurationName, newConfigurationName);
                        }
                        _elementFilterSelected.ConfigurationName = newConfigurationName;

                        _comboBoxSavedConfiguration.SelectedIndexChanged -= new EventHandler(comboBoxSavedConfiguration_SelectedIndexChanged);
                        SetSavedConfiguration(null, null);

                        SetConfigurationControls();
                        _comboBoxSavedConfiguration.SelectedIndexChanged += new EventHandler(comboBoxSavedConfiguration_SelectedIndexChanged);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" buttonRename_Click(object sender, EventArgs e)  ", ex);
            }

        }

        /// <summary>
        /// Returns early only when the selected row is a DataRowView whose Value is DBNull. Any
        /// other item goes on to be deleted by its displayed Text.
        /// </summary>
        public override void DeleteClick()
        {
            try
            {
                DataRowView dr = _comboBoxSavedConfiguration.SelectedItem as DataRowView;
                if (dr != null)
                {
                    if (dr["Value"] is DBNull) return;
                }

                Int32 selectedIndx = _comboBoxSavedConfiguration.SelectedIndex;
                // The name is read before the selection is reset, because setting SelectedIndex to
                // 0 changes Text.
                String selectedConfiguration = _comboBoxSavedConfiguration.Text;
                String configurationFileName = null;
                String categoryFileName = null;
                GetFiles(selectedConfiguration, out configurationFileName, out categoryFileName);

                // The first entry is selected before the files are deleted, so the combo box no
                // longer points at the configuration being removed.
                _comboBoxSavedConfiguration.SelectedIndex = 0;

                InputOutputUtilities.DeleteFile(configurationFileName);
                InputOutputUtilities.DeleteFile(categoryFileName);

                // The sort filter entry is removed only when singleCategory is set, as in rename.
                if (SortFilterController != null)
                {
                    if (!String.IsNullOrEmpty(singleCategory))
                        SortFilterController.Delete(singleCategory, selectedConfiguration);
                }
                

                SetSavedConfiguration(null, null);



                SetConfigurationControls();
                // The combo box handler stays attached during this rebuild, unlike in save-as and
                // rename. The element browser is then refreshed.
                CloseDataRefresh();
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" buttonDelete_Click(object sender, EventArgs e)  ", ex);
            }
        }
    }
}
