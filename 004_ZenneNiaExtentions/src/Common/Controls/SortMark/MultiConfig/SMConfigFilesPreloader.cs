/*
 * Copies SortMark configuration files for one Revit category from a source folder tree into a
 * destination tree without overwriting. The constructor chooses a subfolder under "Configurations"
 * and sets the same relative path on both sides: the region name if that folder exists in the
 * source, otherwise "Common". LoadNeededFilesToDestination then works inside the category's
 * subfolder. It copies each SMConfig whose GUID is not in the destination's recorded list and
 * whose file name is not taken, adds the copied GUIDs to that list and persists it. Every failure
 * is swallowed.
 */
using System;
using System.Linq;
using System.IO;

using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Controls.SortMark.Config;

using ZenneNia.Extentions.Common.ConfigurationFiles;

namespace ZenneNia.Extentions.Common.Controls.SortMark.MultiConfig
{
    public class SMConfigFilesPreloader
    {
        private string _sourceDirectory;
        private string _destinationDirectory;

        public string SourceDirectory
        {
            get { return _sourceDirectory; }
            set { _sourceDirectory = value; }
        }

        public string DestinationDirectory
        {
            get { return _destinationDirectory; }
            set { _destinationDirectory = value; }
        }

        public SMConfigFilesPreloader(String sourceDirectory, String destinationDirectory)
        {
            string sourceConfigs = Path.Combine(sourceDirectory, "Configurations");
            string destinationConfigs = Path.Combine(destinationDirectory, "Configurations");

            string regionName = TelveTor.Utilities.RegionUtils.GetRegionName("Common");
            string regionToUse = Path.Combine(sourceConfigs, regionName);
            // Only the source is checked. The destination path uses the region name even if that
            // folder does not exist there yet.
            if (Directory.Exists(regionToUse))
            {
                _sourceDirectory = regionToUse;
                _destinationDirectory = Path.Combine(destinationConfigs, regionName);
            }
            else
            {
                _sourceDirectory = Path.Combine(sourceConfigs, "Common");
                _destinationDirectory = Path.Combine(destinationConfigs, "Common");
            }
        }

        public void LoadNeededFilesToDestination(BuiltInCategory bic)
        {
            try
            {
                // The enum member name, such as OST_Doors, is used as the folder name on both
                // sides.
                String sourceDir = Path.Combine(_sourceDirectory, bic.ToString());
                String destinationDir = Path.Combine(_destinationDirectory, bic.ToString());

                if (Directory.Exists(sourceDir))
                {
                    TelveTor.Utilities.InputOutputUtilities.CreateDirectory(destinationDir);
   
                    var destinationPathExist = ExistingConfigurationsInDir.GetFromDirectory(destinationDir);
                    var directoryProvider = new SerializedTypeProvider(sourceDir);
                    var allConfigs = directoryProvider.GetObjectsAndFileInfoFromPath<SMConfig>();
                    if (allConfigs != null)
                    {
                        foreach (var config in allConfigs)
                        {
                            try
                            {
                                // A configuration is skipped when its GUID is already in the
                                // destination's recorded list, even if its file name differs.
                                if (!destinationPathExist.ConfigurationsGUIDS.Any(x => x == config.Item.ConfigurationGUID))
                                {
                                    String destinationFile = Path.Combine(destinationDir, config.FileInformation.Name);
                                    // A name clash with a file of a different GUID is skipped and
                                    // not recorded, so a later run checks it again.
                                    if (!File.Exists(destinationFile))
                                    {
                                        // With overwrite set to false, CopyTo throws if the file
                                        // appears meanwhile. The per-file catch then moves on to
                                        // the next configuration.
                                        var fileOnDestination = config.FileInformation.CopyTo(destinationFile, false);
                                        if (fileOnDestination != null)
                                            destinationPathExist.ConfigurationsGUIDS.Add(config.Item.ConfigurationGUID);
                                    }
                                }
                            }
                            catch { }
                        }

                        // The list is written even when nothing was copied. This is reached only
                        // when reading the source returned a non-null result.
                        destinationPathExist.Pesist(destinationDir);
                    }
                }
            }
            catch { }
        }
    }
}
