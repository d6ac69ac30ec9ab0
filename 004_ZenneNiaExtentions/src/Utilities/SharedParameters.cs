using System.Collections.Generic;
using System.IO;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>
    /// Creates the add-in's shared parameters: their definitions in a shared parameter file and their
    /// bindings to categories in the document.
    /// </summary>
    public static class SharedParameters
    {
        /// <summary>
        /// The add-in's own shared parameter file, in its application data folder.
        /// </summary>
        public static string tools4RevitSharedFile = "T4R_SharedParameters.txt";

        /// <summary>
        /// The names the last CreateSharedParametersNew bound or added, and those that were there
        /// already; each name ends with a line break.
        /// </summary>
        public static string CreatedParameters = string.Empty;
        public static string ExistingParameters = string.Empty;

        /// <summary>
        /// A parameter to create: visible false hides it from the user (data the add-in keeps for
        /// itself); typeBinding binds it to the categories' types instead of their instances.
        /// </summary>
        public class Definition
        {
            public string Name;
            public ParameterType Type;
            public CategorySet Categories;
            public BuiltInParameterGroup Group;
            public bool Visible;
            public bool TypeBinding;

            public Definition(string name, ParameterType type, CategorySet categories, BuiltInParameterGroup group, bool visible, bool typeBinding)
            {
                Name = name;
                Type = type;
                Categories = categories;
                Group = group;
                Visible = visible;
                TypeBinding = typeBinding;
            }

            public Definition(string name, ParameterType type, CategorySet categories, bool visible)
                : this(name, type, categories, BuiltInParameterGroup.INVALID, visible, false)
            {
            }
        }

        /// <summary>
        /// Finds or creates the definitions in the group of the shared parameter file (a bare file name is
        /// a file in the add-in's folder, made when missing; an empty group is the add-in's name).
        /// createFamilyParameterBinding (the binding for the categories' family instances) and
        /// createProjectParameterBinding bind those not bound yet to their categories; rebind also binds
        /// those and adds the categories to the bindings already there. The application's shared
        /// parameter file is set back afterwards. The callers work on projects: force,
        /// addToGroundFloorConstruction and assignToTableColumns have no effect here.
        /// </summary>
        public static void CreateSharedParametersNew(Document document, string sharedParametersFile, string groupName,
            Dictionary<string, Definition> definitions, bool createFamilyParameterBinding = false, bool createProjectParameterBinding = true,
            bool rebind = false, bool force = false, bool addToGroundFloorConstruction = false, bool assignToTableColumns = false)
        {
            CreatedParameters = string.Empty;
            ExistingParameters = string.Empty;
            if (definitions == null || definitions.Count == 0)
                return;

            string path = Path.IsPathRooted(sharedParametersFile) ? sharedParametersFile : ApplicationData.GetFileName(sharedParametersFile);
            if (!File.Exists(path))
                File.WriteAllText(path, "");
            if (string.IsNullOrEmpty(groupName))
                groupName = ConfigAppDomain.GetComponentDisplayName();

            Application application = document.Application;
            string originalFile = application.SharedParametersFilename;
            try
            {
                application.SharedParametersFilename = path;
                DefinitionFile file = application.OpenSharedParameterFile();
                DefinitionGroup group = file.Groups[groupName] ?? file.Groups.Create(groupName);
                foreach (Definition definition in definitions.Values)
                {
                    ExternalDefinition external = group.Definitions[definition.Name] as ExternalDefinition;
                    if (external == null)
                    {
                        ExternalDefinitionCreationOptions options = new ExternalDefinitionCreationOptions(definition.Name, definition.Type);
                        options.Visible = definition.Visible;
                        external = (ExternalDefinition)group.Definitions.Create(options);
                    }

                    if ((createFamilyParameterBinding || createProjectParameterBinding || rebind) && Bind(document, external, definition.Categories, !definition.TypeBinding, definition.Group, rebind))
                        CreatedParameters += definition.Name + "\n";
                    else
                        ExistingParameters += definition.Name + "\n";
                }
            }
            finally
            {
                application.SharedParametersFilename = originalFile;
            }
        }

        /// <summary>
        /// Binds the definition to the categories; categories are added to a binding already there.
        /// </summary>
        public static void CreateSharedParameter(Document document, Autodesk.Revit.DB.Definition definition, bool instance, List<Category> categories)
        {
            CategorySet categorySet = document.Application.Create.NewCategorySet();
            foreach (Category category in categories)
                categorySet.Insert(category);
            Bind(document, definition, categorySet, instance, BuiltInParameterGroup.INVALID, true);
        }

        /// <summary>
        /// True when a binding was made or extended.
        /// </summary>
        private static bool Bind(Document document, Autodesk.Revit.DB.Definition definition, CategorySet categories, bool instance,
            BuiltInParameterGroup group, bool extendExisting)
        {
            BindingMap bindings = document.ParameterBindings;
            if (!bindings.Contains(definition))
                return bindings.Insert(definition, NewBinding(document, categories, instance), group);
            if (!extendExisting)
                return false;

            ElementBinding existing = bindings.get_Item(definition) as ElementBinding;
            CategorySet merged = document.Application.Create.NewCategorySet();
            bool added = false;
            if (existing != null)
            {
                foreach (Category category in existing.Categories)
                    merged.Insert(category);
            }
            foreach (Category category in categories)
                added |= merged.Insert(category);
            return added && bindings.ReInsert(definition, NewBinding(document, merged, existing == null ? instance : existing is InstanceBinding), group);
        }

        private static ElementBinding NewBinding(Document document, CategorySet categories, bool instance)
        {
            if (instance)
                return document.Application.Create.NewInstanceBinding(categories);
            return document.Application.Create.NewTypeBinding(categories);
        }
    }
}
