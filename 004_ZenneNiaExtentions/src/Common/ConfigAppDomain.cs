using System.IO;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common
{
    /// <summary>
    /// The add-in's names (message box captions, transaction and parameter group names) and its help.
    /// </summary>
    public static class ConfigAppDomain
    {
        /// <summary>
        /// The name the user sees, as the add-in manifest and the ribbon panel give it.
        /// </summary>
        public static string GetComponentDisplayName()
        {
            return "ZenneNia";
        }

        /// <summary>
        /// The add-in's assembly name.
        /// </summary>
        public static string GetComponentName()
        {
            return typeof(ConfigAppDomain).Assembly.GetName().Name;
        }

        /// <summary>
        /// Opens the help file beside the add-in's assembly; without one, says where it was looked for.
        /// </summary>
        public static void ShowHelp()
        {
            string helpFile = Path.Combine(Path.GetDirectoryName(typeof(ConfigAppDomain).Assembly.Location), "ZenneNia.chm");
            if (File.Exists(helpFile))
            {
                Help.ShowHelp(null, helpFile);
            }
            else
            {
                MessageBox.Show(string.Format("The help file '{0}' was not found.", helpFile), GetComponentDisplayName(), MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
    }
}
