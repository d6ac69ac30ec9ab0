using System.Windows.Forms;
using Autodesk.Revit.DB;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Checks and records of errors that the add-in's data stores can run into.
    /// </summary>
    public static class GlobalErrorHandler
    {
        /// <summary>
        /// Data kept on the Project Information element needs a document that has one (a family document
        /// has none).
        /// </summary>
        public static bool IsProjectInformationAccesibile(Document document, bool showMessage)
        {
            if (document != null && document.ProjectInformation != null)
                return true;
            if (showMessage)
                MessageBoxUtilities.ShowMessage("messageProjectInformationNotAccessible", MessageBoxIcon.Exclamation);
            return false;
        }

        /// <summary>
        /// Writes the failed serialization into the log.
        /// </summary>
        public static void SetLastSerializationError()
        {
            MuiManager.WriteLogMessage("XML serialization failed: the serializer could not be created.");
        }
    }
}
