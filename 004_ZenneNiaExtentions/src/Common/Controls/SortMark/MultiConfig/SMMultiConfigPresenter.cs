/*
 * Presenter that connects a view listing SMConfig configuration files to the repository that
 * stores them. The constructor subscribes to six view events and loads the list at once, so the
 * view and repository must be usable before construction. LoadConfigurations reloads the
 * repository and pushes both the list and the repository's default into the view. New, Delete and
 * Rename call it afterwards so the view matches the repository. New and Rename share one name
 * prompt, and both reject names that fail ValidateFileName or equal the localized "please select"
 * caption.
 */
using System;
using System.Text;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.ConfigurationFiles;
using TelveTor.Utilities;
using ZenneNia.Extentions.Utilities;
using Localization = Tallenex.Mui.Localization;


namespace ZenneNia.Extentions.Common.Controls.SortMark.MultiConfig
{
    public class SMMultiConfigPresenter
    {
        /// <summary>
        /// The view supplies the current selection and raises the user's commands; the presenter
        /// never keeps its own copy of the selection.
        /// </summary>
        readonly IConfigurationView<DeserializedObjectFromFile<SMConfig>> _view;
        readonly IConfigurationFilesRepository<SMConfig> _repository;

        public SMMultiConfigPresenter(IConfigurationView
            <DeserializedObjectFromFile<SMConfig>> view,
            IConfigurationFilesRepository<SMConfig> repository)
        {
            _view = view;
            _repository = repository;

            // The view's event lists hold references to this presenter for as long as the view
            // lives; no handler is ever detached.
            view.ConfigurationChanged += ConfigurationChanged;
            view.NewConfiguration += NewConfiguration;
            view.SaveConfiguration += SaveConfiguration;
            view.DeleteConfiguration += DeleteConfiguration;
            view.RenameConfiguration += RenameConfiguration;
            view.SetDefaultConfiguration += SetDefaultConfiguration;

            LoadConfigurations();
        }

        //PUBLIC

        public void LoadConfigurations()
        {
            // Reload first so the list and the default below come from the repository's current
            // state, not a cached one.
            _repository.ReLoad();
            _view.LoadConfigurations(_repository.Configurations);
            // Set after the list is filled, so the default is picked from the entries just loaded.
            _view.SetConfiguration(_repository.GetDefaultConfig());
        }

        //PRIVATE

        private void ConfigurationChanged(object sender, EventArgs e)
        {
            _view.LoadConfiguration(_view.SelectedConfiguration);
        }

        private void NewConfiguration(object sender, EventArgs e)
        {
            // New is given the selected configuration together with the new name, so without a
            // selection the command does nothing.
            if (_view.SelectedConfiguration != null)
            {
                string defaultName = _view.SelectedConfiguration.Item.ConfigurationName;
                // The placeholder entry's name makes a poor suggestion, so the generic localized
                // "new name" is offered instead.
                if (defaultName == Localization.GetString("globalCaptionPleaseSelectConfiguration"))
                    defaultName = Localization.GetString("globalCaptionNewName");

                string name = GetName(defaultName);
                // GetName returns "" when the dialog is cancelled, so cancel and blank input both
                // end here silently.
                if (string.IsNullOrWhiteSpace(name) == false)
                {
                    if (InputOutputUtilities.
                    ValidateFileName(name) &&
                        name != Localization.GetString("globalCaptionPleaseSelectConfiguration"))
                    {
                        // A null result means the repository produced no configuration; the reload
                        // below still runs.
                        var configNew = _repository.New(_view.SelectedConfiguration, name);
                        LoadConfigurations();
                        if (configNew != null)
                        {
                            // The default is set after the reload, so the explicit
                            // SetConfiguration is what moves the view to the new entry.
                            _repository.SetDefaultConfig(configNew);
                            _view.SetConfiguration(configNew);
                            _repository.SetDefaultConfig(configNew);
                        }
                    }
                    else
                    {
                        MessageBoxUtilities.ShowMessage1(
                            Localization.GetString("messageNameContainsInvalidCharacters"));
                    }
                }
            }
        }

        /// <summary>
        /// Saves whatever the view currently holds for the selection; with no selection nothing is
        /// written.
        /// </summary>
        private void SaveConfiguration(object sender, EventArgs e)
        {
            if (_view.SelectedConfiguration != null)
            {
                _repository.Save(_view.SelectedConfiguration);
            }
        }

        private void DeleteConfiguration(object sender, EventArgs e)
        {
            if (_view.SelectedConfiguration != null)
            {
                _repository.Delete(_view.SelectedConfiguration);
                // Reloading drops the deleted entry from the list and moves the view to the
                // repository's default.
                LoadConfigurations();
            }
        }

        /// <summary>
        /// Shows a modal prompt pre-filled with defaultName and returns the typed value on OK,
        /// otherwise "". The Rename caption is used for both New and Rename.
        /// </summary>
        private string GetName(string defaultName)
        {
            FormGetValue frmGetValue = new FormGetValue(
                Localization.GetString("globalCaptionRename"),
                typeof(string),
                Localization.GetString("messageEnterConfigurationName"));
            frmGetValue.SetDefaultValueString(defaultName);
            if (frmGetValue.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                return frmGetValue.ReturnValue;
            return "";
        }

        private void RenameConfiguration(object sender, EventArgs e)
        {
            if (_view.SelectedConfiguration != null)
            {
                string defaultName = _view.SelectedConfiguration.Item.ConfigurationName;
                if (defaultName == Localization.GetString("globalCaptionPleaseSelectConfiguration"))
                    defaultName = Localization.GetString("globalCaptionNewName");

                string name = GetName(defaultName);
                if (string.IsNullOrWhiteSpace(name) == false)
                {
                    if (InputOutputUtilities.ValidateFileName(name) && name != Localization.GetString("globalCaptionPleaseSelectConfiguration"))
                    {
                        _repository.Rename(_view.SelectedConfiguration, name);
                        // Marking the renamed entry as default means the reload's
                        // SetConfiguration(GetDefaultConfig()) reselects it in the view.
                        _repository.SetDefaultConfig(_view.SelectedConfiguration);
                        LoadConfigurations();
                    }
                    else
                    {
                        MessageBoxUtilities.ShowMessage1(
                            Localization.GetString("messageNameContainsInvalidCharacters"));
                    }
                }
            }
        }

        /// <summary>
        /// Unlike the other handlers, this one does no null check; any exception from the
        /// repository is discarded and the view is not reloaded.
        /// </summary>
        private void SetDefaultConfiguration(object sender, EventArgs e)
        {
            try
            {
                _repository.SetDefaultConfig(_view.SelectedConfiguration);
            }
            catch { }
        }
    }
}
