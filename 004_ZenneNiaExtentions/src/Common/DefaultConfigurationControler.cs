/*
 * Handles one library's default configuration files, kept in a folder under the library location
 * that the multiconfiguration controller reports. SetDefault copies that folder's Default.xml into
 * application data, under the controller's serialization name, and then notifies subscribers.
 * SetDefaultSelectedParameters depends on that copy and reads it back as a list of parameters.
 * SetDefaultFilterSelected reads grouping_Default.xml from the same folder and falls back to
 * Level/Common. AddDefaultConfigurations lists every file in the folder into a DataTable.
 */
using System;
using System.Linq;
using System.IO;
using TelveTor.DebugUtilities;
using System.Data;
using ZenneNia.Extentions.Utilities;
using System.Threading;
using TelveTor.Utilities;
using ZenneNia.Extentions.Common.Interfaces;
using System.Collections.Generic;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.Common
{
    public class DefaultConfigurationControler : IDefaultConfigurationControler
    {
        /// <summary>
        /// Subfolder name, joined with GetLibraryLocation() whenever the default files are located.
        /// </summary>
        string _folder;
        /// <summary>
        /// Supplies both the library root and the serialization name used for the application-data
        /// copy.
        /// </summary>
        IMulticonfigurationController _multiconfigurationController;

        public DefaultConfigurationControler(
            IMulticonfigurationController elementInfoControler, 
            string folder)
        {
            _multiconfigurationController = elementInfoControler;
            _folder = folder;
        }

        /// <summary>
        /// Reachable only through the IDefaultConfigurationControler interface, so subscribers must
        /// hold the object as that interface.
        /// </summary>
        private event EventHandler _externalEventHandler;
        event EventHandler IDefaultConfigurationControler.ExternalEventHandler
        {
            add { _externalEventHandler += value; }
            remove { _externalEventHandler -= value; }
        }

        public void SetDefault()
        {
            string configFolder = Path.Combine(
            _multiconfigurationController.GetLibraryLocation(),
            _folder);
            string src = Path.Combine(configFolder, "Default.xml");
            // Example: serialization name "Columns" targets the application-data file Columns.xml,
            // which overwrites any earlier user copy.
            string dest = ApplicationData.GetFilePath(_multiconfigurationController.GetSerializationName() + ".xml");
            InputOutputUtilities.CopyFile(src, dest);
            Thread.Sleep(400);
            // Raised only after the copy and the pause, with this controller as sender and null
            // EventArgs.
            if (_externalEventHandler != null) _externalEventHandler(this, null);

        }

        /// <summary>
        /// Appends one row per file in the library folder: name without extension, full path, null,
        /// true. Any error, such as a missing folder, is logged and keeps the rows added so far.
        /// </summary>
        /// <summary>
        /// Puts the library's default columns in place (SetDefault) and offers them as fields of the
        /// group given.
        /// </summary>
        public void SetDefaultSelectedParameters(Group groupingSelectedParameters, ref ElementFilter elementFilter)
        {
            // SetDefault runs first so the deserialization below reads the freshly copied
            // Default.xml and not a previous user file.
            SetDefault();
            List<ParameterInfo> parameters = ApplicationData.DeserializeXml(typeof(List<ParameterInfo>),
                _multiconfigurationController.GetSerializationName() + ".xml", true) as List<ParameterInfo>;
            // When the file cannot be read as a parameter list, elementFilter is left untouched.
            if (parameters == null)
                return;
            foreach (ParameterInfo parameter in parameters)
            {
                // Fields are appended, and each belongs only to the given group's name.
                elementFilter.Fields.Add(new Field
                {
                    Name = parameter.Name,
                    mlCode = parameter.mlCode,
                    GroupCollection = new List<string> { groupingSelectedParameters.Name }
                });
            }
        }

        /// <summary>The library's default grouping (grouping_Default.xml beside Default.xml), else Level; saved as the filter's selection.</summary>
        public void SetDefaultFilterSelected(ElementFilter filter, ref ElementFilterSelected filterSelected)
        {
            string src = Path.Combine(_multiconfigurationController.GetLibraryLocation(), _folder, "grouping_Default.xml");
            // A missing file and a null deserialization result both lead to the built-in fallback
            // below.
            filterSelected = File.Exists(src) ? ElementFilterSelected.DeserializeXml(src) : null;
            if (filterSelected == null)
            {
                filterSelected = new ElementFilterSelected();
                filterSelected.Fields = new List<string> { Controls.GlobalConstantsBid.ParameterName_Level };
                filterSelected.Groups = new List<string> { Controls.GlobalConstantsBid.GroupingCategory_Common };
            }
            // Whichever selection was chosen is stored through the filter, and the ref parameter
            // also hands it back to the caller.
            filter.SerializeSelected(filterSelected);
        }

        public void AddDefaultConfigurations(ref DataTable dt)
        {
            try
            {
                string configFolder = Path.Combine(
                    _multiconfigurationController.GetLibraryLocation(),
                    _folder);

                // Lists every file, whatever its extension; a missing folder throws and ends up in
                // the catch below.
                string[] filePaths = Directory.GetFiles(configFolder);
                var f = from item in filePaths
                        select new
                        {
                            item,
                            fn = Path.GetFileNameWithoutExtension(item)
                        };
                var f0 = from a in f
                         select new
                         {
                             a,
                             spl = a.fn.Split('_')
                         };
                var f1 = from a0 in f0
                         select new
                         {
                             a0,
                             cn = a0.spl.Length > 0 ? a0.spl[0] : ""
                         };
                // FullName holds the file name without extension, and fn holds the full path.
                var f2 = from a1 in f1
                         select new
                         {
                             FullName = a1.a0.a.fn,
                             fn = a1.a0.a.item
                         };
                foreach (var item in f2)
                {
                    // Example: a file Walls_A.xml in the folder becomes the row ("Walls_A", full
                    // path, null, true). The table's column order must match these four values.
                    dt.Rows.Add(item.FullName, item.fn, null, true);
                }

            }
            catch (Exception e)
            {
                DebugUtils.WriteLine(" AddDefaultConfigurations(ref DataTable dt)  ", e);
            }
        }
    }
}
