using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>The value of one parameter, saved to be given back to the same or another element (e.g. after a type change).</summary>
    public class ParameterInformation
    {
        public string Name { get; private set; }
        public BuiltInParameter BuiltInParameter { get; private set; }
        public StorageType StorageType { get; private set; }
        public object Value { get; private set; }

        public ParameterInformation(Parameter parameter)
        {
            Name = parameter.Definition.Name;
            InternalDefinition definition = parameter.Definition as InternalDefinition;
            BuiltInParameter = definition == null ? BuiltInParameter.INVALID : definition.BuiltInParameter;
            StorageType = parameter.StorageType;
            Value = ParameterUtils.GetParameterValue(parameter);
        }

        /// <summary>A parameter whose value can be written back: present, writable and with a storage type.</summary>
        public static bool IsValidParameterForCopying(Parameter parameter)
        {
            return parameter != null && !parameter.IsReadOnly && parameter.StorageType != StorageType.None;
        }

        /// <summary>The values of all the instance's writable parameters.</summary>
        public static List<ParameterInformation> SaveParameters(FamilyInstance instance)
        {
            List<ParameterInformation> result = new List<ParameterInformation>();
            foreach (Parameter parameter in instance.Parameters)
                if (IsValidParameterForCopying(parameter)) result.Add(new ParameterInformation(parameter));
            return result;
        }

        /// <summary>The values of the instance's writable parameters with the given names.</summary>
        public static List<ParameterInformation> SaveParameters(FamilyInstance instance, List<string> names)
        {
            List<ParameterInformation> result = new List<ParameterInformation>();
            foreach (string name in names)
            {
                Parameter parameter = ParameterUtils.GetParameter(instance, name);
                if (IsValidParameterForCopying(parameter)) result.Add(new ParameterInformation(parameter));
            }
            return result;
        }

        /// <summary>Writes the value to the element's parameter of the same name; false when it has none or it cannot be set.</summary>
        public bool RestoreParameterByName(Element element)
        {
            Parameter parameter = ParameterUtils.GetParameter(element, Name);
            return IsValidParameterForCopying(parameter) && parameter.StorageType == StorageType && ParameterUtils.SetParameterValue(parameter, Value);
        }

        public static void RestoreParameterByName(FamilyInstance instance, List<ParameterInformation> parameters)
        {
            if (parameters == null) return;
            foreach (ParameterInformation information in parameters) information.RestoreParameterByName(instance);
        }

        /// <summary>Writes each value to the instance's same parameter: the same built-in parameter, else the one of the same name.</summary>
        public static void RestoreParameters(FamilyInstance instance, List<ParameterInformation> parameters)
        {
            if (parameters == null) return;
            foreach (ParameterInformation information in parameters)
            {
                Parameter parameter = information.BuiltInParameter != BuiltInParameter.INVALID
                    ? instance.get_Parameter(information.BuiltInParameter)
                    : ParameterUtils.GetParameter(instance, information.Name);
                if (IsValidParameterForCopying(parameter) && parameter.StorageType == information.StorageType)
                    ParameterUtils.SetParameterValue(parameter, information.Value);
            }
        }
    }
}
