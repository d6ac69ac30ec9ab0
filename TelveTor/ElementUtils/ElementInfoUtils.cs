using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;

namespace TelveTor.ElementUtils
{
    /// <summary>Type, family and material facts of elements.</summary>
    public static class ElementInfoUtils
    {
        /// <summary>The element's type (ElementType) looked up in document, or in the element's own document when null.</summary>
        public static Element GetObjectTypeAsElement(this Element element, Document document = null)
        {
            if (element == null) return null;
            ElementId typeId = element.GetTypeId();
            if (typeId == null || typeId == ElementId.InvalidElementId) return null;
            return (document ?? element.Document).GetElement(typeId);
        }

        public static ElementType GetObjectTypeAsElementType(object element)
        {
            return GetObjectTypeAsElement(element as Element) as ElementType;
        }

        /// <summary>
        /// Family name and type name of an element (of a type: its own); familyTypeName gets a family instance's type name
        /// (its ALL_MODEL_TYPE_NAME) and else "Family : Type". A family instance also gives its space
        /// (space keeps its incoming value when the instance has none); a type gives its own names. Values not
        /// found stay as they are.
        /// </summary>
        public static void GetFamilyAndTypeInfo(Element element, ref string familyName, ref string typeName, ref string familyTypeName, ref Space space)
        {
            if (element == null) return;
            Element typeElement = element as ElementType ?? GetObjectTypeAsElement(element);
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                familyName = instance.Symbol.Family.Name;
                if (typeElement == null) return;
                typeName = typeElement.Name;
                Parameter parameter = typeElement.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_NAME);
                familyTypeName = parameter != null ? parameter.AsString() : typeElement.Name;
                try
                {
                    if (instance.Space != null) space = instance.Space;
                }
                catch
                {
                }
                return;
            }
            ElementType type = typeElement as ElementType;
            if (type == null) return;
            familyName = type.FamilyName;
            typeName = type.Name;
            if (!string.IsNullOrEmpty(typeName) && !string.IsNullOrEmpty(familyName))
                familyTypeName = familyName + " : " + typeName;
        }

        public static bool CheckIfChangeTypeIsAvailable(List<Element> elements)
        {
            Family family = null;
            return CheckIfChangeTypeIsAvailable(elements, ref family);
        }

        /// <summary>True when every element is a family instance of one and the same family, which is returned.</summary>
        public static bool CheckIfChangeTypeIsAvailable(List<Element> elements, ref Family family)
        {
            family = null;
            if (elements == null || elements.Count == 0) return false;
            foreach (Element element in elements)
            {
                FamilyInstance instance = element as FamilyInstance;
                if (instance == null || instance.Symbol == null) return false;
                Family current = instance.Symbol.Family;
                if (family != null && family.Id != current.Id)
                {
                    family = null;
                    return false;
                }
                family = current;
            }
            return true;
        }

        /// <summary>Gives the instance the type typeId unless it has it already.</summary>
        public static void ChangeTypeId(FamilyInstance instance, ElementId typeId)
        {
            if (instance == null || typeId == null || instance.GetTypeId() == typeId) return;
            instance.ChangeTypeId(typeId);
        }

        public static string GetFaceMaterialName(Document document, Face face)
        {
            if (face == null) return null;
            Element material = document.GetElement(face.MaterialElementId);
            return material == null ? null : material.Name;
        }
    }
}
