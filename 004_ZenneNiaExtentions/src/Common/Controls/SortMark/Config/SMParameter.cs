using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Config
{
    /// <summary>
    /// A value the sort-mark reads from an element (for sorting or for the mark): a parameter of the
    /// element or of a related element (its type, family, host, host's type or space), a built-in
    /// parameter, or a predefined value (position, level, room, sorting lines). Two parameters are the
    /// same when their ID is, so a setup read from a file finds the predefined ones.
    /// </summary>
    public class SMParameter
    {
        public enum ParameterSource { Instance, Type, Family, Host, HostType, Space }

        public enum ParameterType { Parameter, BuiltInParameter, Predefined }

        /// <summary>The values of the Revit API's StorageType.</summary>
        public enum ParameterStorageType { None = 0, Integer = 1, Double = 2, String = 3, ElementId = 4 }

        public string InternalName = "";
        public string DisplayName = "";
        public ParameterType Type;
        public ParameterSource Source;
        public ParameterStorageType StorageType;
        public ParameterStorageType DisplayType;
        /// <summary>The display name follows the parameter's own name (with its source).</summary>
        public bool UseDefaultName = true;

        /// <summary>Set while the parameters of the elements are collected.</summary>
        [XmlIgnore]
        public bool Exists;

        public SMParameter()
        {
        }

        public SMParameter(ParameterType type, ParameterSource source, string internalName, ParameterStorageType storageType)
        {
            Type = type;
            Source = source;
            InternalName = internalName;
            StorageType = storageType;
            DisplayType = storageType;
            DisplayName = internalName;
        }

        public string ID()
        {
            return Type + "|" + Source + "|" + InternalName;
        }

        public override bool Equals(object obj)
        {
            SMParameter other = obj as SMParameter;
            return other != null && other.ID() == ID();
        }

        public override int GetHashCode()
        {
            return ID().GetHashCode();
        }

        public static bool operator ==(SMParameter a, SMParameter b)
        {
            return ReferenceEquals(a, b) || (!ReferenceEquals(a, null) && a.Equals(b));
        }

        public static bool operator !=(SMParameter a, SMParameter b)
        {
            return !(a == b);
        }

        public override string ToString()
        {
            return DisplayName;
        }
    }

    /// <summary>
    /// Parameters in order, each once.
    /// </summary>
    public class SMParameters : List<SMParameter>
    {
        public void AddIfNotContains(SMParameter parameter)
        {
            if (!Contains(parameter))
                Add(parameter);
        }

        public void AddRangeIfNotContains(IEnumerable<SMParameter> parameters)
        {
            foreach (SMParameter parameter in parameters)
                AddIfNotContains(parameter);
        }

        public void RemoveNotExisting()
        {
            RemoveAll(p => !p.Exists);
        }
    }
}
