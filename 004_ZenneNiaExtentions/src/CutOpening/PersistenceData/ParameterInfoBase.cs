using System.IO;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    /// <summary>
    /// A shared parameter the openings are marked with (marking, shape, elevation): its name, the group
    /// and the shared parameter file it is defined in, kept with the opening data (XML).
    /// </summary>
    public class ParameterInfoBase
    {
        public string Name;
        public string GroupName;
        public ParameterType ParameterType = ParameterType.Text;
        public string SharedParametersFilePath;

        /// <summary>
        /// The definition in the shared parameter file; createIfMissing makes the file, group and
        /// definition that are not there yet, else null is returned for them.
        /// </summary>
        public Definition CreateSharedParameterDefinition(UIApplication uiApp, bool createIfMissing)
        {
            if (string.IsNullOrEmpty(SharedParametersFilePath) || string.IsNullOrEmpty(Name))
                return null;
            if (!File.Exists(SharedParametersFilePath))
            {
                if (!createIfMissing)
                    return null;
                File.WriteAllText(SharedParametersFilePath, "");
            }

            Application application = uiApp.Application;
            string originalFile = application.SharedParametersFilename;
            try
            {
                application.SharedParametersFilename = SharedParametersFilePath;
                DefinitionFile file = application.OpenSharedParameterFile();
                string groupName = string.IsNullOrEmpty(GroupName) ? Name : GroupName;
                DefinitionGroup group = file.Groups[groupName] ?? (createIfMissing ? file.Groups.Create(groupName) : null);
                if (group == null)
                    return null;
                Definition definition = group.Definitions[Name];
                if (definition == null && createIfMissing)
                    definition = group.Definitions.Create(new ExternalDefinitionCreationOptions(Name, ParameterType));
                return definition;
            }
            finally
            {
                application.SharedParametersFilename = originalFile;
            }
        }

        /// <summary>The element's parameter of that name, or null.</summary>
        public static Parameter GetParameter(Element element, ParameterInfoBase info)
        {
            return info == null ? null : element.GetParameter(info.Name);
        }
    }

    public static class ParameterInfoBaseExtensions
    {
        /// <summary>The element's parameter of the info's name, or null.</summary>
        public static Parameter GetParameter(this Element element, ParameterInfoBase info)
        {
            return ParameterInfoBase.GetParameter(element, info);
        }
    }
}
