using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// A parameter as a grid column: its name, caption code, storage and kind, and (when read from an
    /// element) the parameter itself and its value as text. Saved with the grid layouts (XML).
    /// </summary>
    public class ParameterInfo
    {
        public string Name;
        /// <summary>The resource key of the caption, for fields that are not model parameters.</summary>
        public string mlCode;
        public StorageType StorageType = StorageType.None;
        /// <summary>The built-in parameter value, or the id of the parameter element of a project or shared parameter.</summary>
        public int ParameterId = -1;
        public bool IsBuiltinParameter;
        public bool IsReadOnly;
        public bool Instance = true;
        public ParameterType ParameterType = ParameterType.Invalid;
        public BuiltInParameterGroup ParameterGroup = BuiltInParameterGroup.INVALID;
        public DisplayUnitType DisplayUnitType = DisplayUnitType.DUT_UNDEFINED;
        public string Value;

        [XmlIgnore]
        public Parameter P;

        public ParameterInfo()
        {
        }

        /// <summary>A field that is no model parameter (Category, Family ...).</summary>
        public ParameterInfo(string name, StorageType storageType, string mlCode)
        {
            Name = name;
            StorageType = storageType;
            this.mlCode = mlCode;
        }

        /// <summary>A built-in parameter, shown under name.</summary>
        public ParameterInfo(BuiltInParameter builtinParameter, StorageType storageType, string name)
        {
            Name = name;
            StorageType = storageType;
            ParameterId = (int)builtinParameter;
            IsBuiltinParameter = true;
        }

        public ParameterInfo(Parameter parameter, bool instance)
        {
            P = parameter;
            Instance = instance;
            Definition definition = parameter.Definition;
            Name = definition.Name;
            StorageType = parameter.StorageType;
            IsReadOnly = parameter.IsReadOnly;
            ParameterType = definition.ParameterType;
            ParameterGroup = definition.ParameterGroup;
            InternalDefinition internalDefinition = definition as InternalDefinition;
            IsBuiltinParameter = internalDefinition != null && internalDefinition.BuiltInParameter != BuiltInParameter.INVALID;
            ParameterId = IsBuiltinParameter ? (int)internalDefinition.BuiltInParameter : parameter.Id.IntegerValue;
            if (StorageType == StorageType.Double)
            {
                try { DisplayUnitType = parameter.DisplayUnitType; }
                catch (Exception) { }
            }
            Value = ParameterUtils.GetParameterValueString(parameter, true);
        }

        public BuiltInParameter BuiltinParam
        {
            get { return IsBuiltinParameter ? (BuiltInParameter)ParameterId : BuiltInParameter.INVALID; }
        }

        /// <summary>Same parameter: same built-in id, or same name for others.</summary>
        public bool IsEqual(ParameterInfo other)
        {
            if (other == null) return false;
            if (IsBuiltinParameter || other.IsBuiltinParameter)
                return IsBuiltinParameter == other.IsBuiltinParameter && ParameterId == other.ParameterId;
            return Name == other.Name;
        }

        /// <summary>Copies every value of this info into target.</summary>
        public void ClonePi(ParameterInfo target)
        {
            target.Name = Name;
            target.mlCode = mlCode;
            target.StorageType = StorageType;
            target.ParameterId = ParameterId;
            target.IsBuiltinParameter = IsBuiltinParameter;
            target.IsReadOnly = IsReadOnly;
            target.Instance = Instance;
            target.ParameterType = ParameterType;
            target.ParameterGroup = ParameterGroup;
            target.DisplayUnitType = DisplayUnitType;
            target.Value = Value;
            target.P = P;
        }

        /// <summary>The name the info stands under in grids and saved layouts.</summary>
        public static string GetParameterInfoName(ParameterInfo info)
        {
            return info == null ? null : info.Name;
        }

        public static ParameterInfo GetMarkParameterInfo()
        {
            return new ParameterInfo(BuiltInParameter.ALL_MODEL_MARK, StorageType.String, "Mark") { mlCode = "globalCaptionMark" };
        }

        public static ParameterInfo GetTypeParameterInfo()
        {
            return new ParameterInfo(BuiltInParameter.ELEM_TYPE_PARAM, StorageType.ElementId, "Type") { mlCode = "globalCaptionType" };
        }

        public static ParameterInfo GetZoneNameParameterInfo()
        {
            return new ParameterInfo(BuiltInParameter.MECH_ZONE_NAME, StorageType.String, "Zone Name") { mlCode = "globalCaptionZoneName", IsReadOnly = true };
        }

        /// <summary>An empty table for a list of parameters: Index, Element (the ParameterInfo), FamilyTypeName, Name, Category.</summary>
        public static DataTable GetElementsDataStructure4ParameterInfo()
        {
            DataTable table = ElementInfoCS.GetElementsDataStructure();
            table.TableName = "Parameters";
            return table;
        }

        /// <summary>The storage type of the parameter called info.Name on the first of the elements that has it (instance or type).</summary>
        public static StorageType GetStorageType(IEnumerable<Element> elements, ParameterInfo info)
        {
            foreach (Element element in elements)
            {
                Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, info.Name);
                if (parameter != null) return parameter.StorageType;
            }
            return info.StorageType;
        }

        public static StorageType GetStorageType(IEnumerable<ElementInfoCS> elements, ParameterInfo info)
        {
            return GetStorageType(elements.Where(e => e != null && e.Element != null).Select(e => e.Element), info);
        }

        /// <summary>The parameter ids of the fields, each looked up by name in the lists in turn; fields found in none are left out.</summary>
        public static List<ElementId> GetFieldsParametrIds(List<string> fieldNames, params List<ParameterInfo>[] lists)
        {
            List<ElementId> result = new List<ElementId>();
            foreach (string name in fieldNames)
            {
                ParameterInfo info = lists.Where(l => l != null).SelectMany(l => l).FirstOrDefault(p => GetParameterInfoName(p) == name);
                if (info != null && info.ParameterId != -1) result.Add(new ElementId(info.ParameterId));
            }
            return result;
        }
    }
}
