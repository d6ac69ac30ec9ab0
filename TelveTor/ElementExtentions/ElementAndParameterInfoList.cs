using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementExtentions
{
    /// <summary>A grid row's element with the parameters read for its columns.</summary>
    public class ElementAndParameterInfoList
    {
        public Element Element;
        public List<ParameterInfo> ParameterInfoList = new List<ParameterInfo>();

        /// <summary>The row's parameter called name (of that storage type, unless None); null when there is none.</summary>
        public ParameterInfo GetParameterFromList(string name, StorageType storageType)
        {
            if (ParameterInfoList == null) return null;
            return ParameterInfoList.FirstOrDefault(p => p != null && p.Name == name && (storageType == StorageType.None || p.StorageType == storageType));
        }

        /// <summary>The first row's parameter called name (see the instance method).</summary>
        public static ParameterInfo GetParameterFromList(List<ElementAndParameterInfoList> rows, string name, StorageType storageType)
        {
            return rows.Select(r => r.GetParameterFromList(name, storageType)).FirstOrDefault(p => p != null);
        }

        public static bool CheckIfListContainsElementIdParameterStorageType(List<ElementAndParameterInfoList> rows, string name)
        {
            return GetParameterFromList(rows, name, StorageType.ElementId) != null;
        }

        public static bool CheckIfListContainsMaterialTypeParameter(List<ElementAndParameterInfoList> rows, string name)
        {
            return rows.Any(r => r.ParameterInfoList != null && r.ParameterInfoList.Any(p => p != null && p.Name == name && p.ParameterType == ParameterType.Material));
        }

        public static bool CheckIfListContainsFamilyTypeParameterType(List<ElementAndParameterInfoList> rows, string name)
        {
            return rows.Any(r => r.ParameterInfoList != null && r.ParameterInfoList.Any(p => p != null && p.Name == name && p.ParameterType == ParameterType.FamilyType));
        }
    }
}
