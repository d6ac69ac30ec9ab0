/*
 * Looks up parameters on an element, falling back from the instance to its type or from one name
 * to others. It reads stored values as boxed objects, text or numbers, and writes values after
 * converting them to the parameter's storage type. The private helpers at the end serve both
 * reading and writing: TryGetDouble and TryGetInteger turn loose input such as text, booleans or
 * ElementIds into numbers, and ConvertToDisplayUnits scales a stored double into the document's
 * display units. A missing element or parameter generally yields null, 0, a default value or
 * false.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>
    /// Reads and writes element parameters by name, built-in id or definition. Values without "NonApi"
    /// in the method name are in Revit's internal units; NonApi values are in the document's display units.
    /// </summary>
    public static class ParameterUtils
    {
        public static Parameter GetParameter(this Element element, string name)
        {
            // A null element, or a null or empty name, gives null; this lets the two-name overload
            // pass an absent alternative name.
            if (element == null || string.IsNullOrEmpty(name)) return null;
            return element.get_Parameter(name);
        }

        /// <summary>The parameter called name, else the one called alternativeName (when given).</summary>
        public static Parameter GetParameter(this Element element, string name, string alternativeName)
        {
            return GetParameter(element, name) ?? GetParameter(element, alternativeName);
        }

        public static Parameter GetParameter(this Element element, BuiltInParameter parameterId)
        {
            if (element == null) return null;
            return element.get_Parameter(parameterId);
        }

        /// <summary>The parameter of the definition: by its built-in id, a shared parameter by its GUID, else by name.</summary>
        public static Parameter GetParameter(this Element element, Definition definition)
        {
            if (element == null || definition == null) return null;
            InternalDefinition internalDefinition = definition as InternalDefinition;
            // Revit reports INVALID for the definitions of project and family parameters, so those
            // fall through to the lookup by name.
            if (internalDefinition != null && internalDefinition.BuiltInParameter != BuiltInParameter.INVALID)
                return element.get_Parameter(internalDefinition.BuiltInParameter);
            ExternalDefinition externalDefinition = definition as ExternalDefinition;
            // A shared parameter is found by its GUID, so it is still matched after a rename or
            // when another parameter has the same name.
            if (externalDefinition != null) return element.get_Parameter(externalDefinition.GUID);
            return element.get_Parameter(definition.Name);
        }

        /// <summary>The first parameter found under any of the names (one name per language).</summary>
        public static Parameter GetMultiLanguageParameter(this Element element, params string[] names)
        {
            if (names == null) return null;
            // Names are tried in the given order, so the earliest name wins when an element has
            // several of them.
            foreach (string name in names)
            {
                Parameter parameter = GetParameter(element, name);
                if (parameter != null) return parameter;
            }
            return null;
        }

        public static Parameter GetParameter_InstanceOrType(Element element, string name)
        {
            bool isTypeParameter = false;
            return GetParameter_InstanceOrType(element, name, ref isTypeParameter);
        }

        /// <summary>The instance parameter, else the type's; isTypeParameter tells which one was found.</summary>
        public static Parameter GetParameter_InstanceOrType(Element element, string name, ref bool isTypeParameter)
        {
            // The flag is reset first, so a value left by the caller never reports a type
            // parameter when nothing is found.
            isTypeParameter = false;
            Parameter parameter = GetParameter(element, name);
            if (parameter != null) return parameter;
            // A null type element is absorbed by the null guard in GetParameter, which gives null.
            parameter = GetParameter(ElementInfoUtils.GetObjectTypeAsElement(element), name);
            isTypeParameter = parameter != null;
            return parameter;
        }

        public static Parameter GetParameter_InstanceOrType(Element element, BuiltInParameter parameterId)
        {
            // The same instance-then-type fallback for built-in ids, but without telling which
            // element held the parameter.
            return GetParameter(element, parameterId) ?? GetParameter(ElementInfoUtils.GetObjectTypeAsElement(element), parameterId);
        }

        public static ParameterSet ParametersSet(this Element element)
        {
            // A null element yields an empty set, so callers can loop over the result without a
            // null check.
            return element == null ? new ParameterSet() : element.Parameters;
        }

        /// <summary>The element's parameters (instance, then type) of the given parameter type.</summary>
        public static List<Parameter> GetElementParameters(Element element, ParameterType parameterType)
        {
            List<Parameter> result = new List<Parameter>();
            // Instance parameters come first in the result, then those of the type.
            foreach (Element source in new[] { element, ElementInfoUtils.GetObjectTypeAsElement(element) })
            {
                if (source == null) continue;
                foreach (Parameter parameter in source.Parameters)
                    if (parameter.Definition.ParameterType == parameterType) result.Add(parameter);
            }
            return result;
        }

        /// <summary>The stored value in its storage type (double, int, string or ElementId), or null without a value.</summary>
        public static object GetParameterValue(this Parameter parameter)
        {
            // The value is boxed, so callers must unbox to the exact type: a Double parameter
            // needs (double), and casting its result to int throws an InvalidCastException.
            if (parameter == null) return null;
            switch (parameter.StorageType)
            {
                case StorageType.Double: return parameter.AsDouble();
                case StorageType.Integer: return parameter.AsInteger();
                case StorageType.String: return parameter.AsString();
                case StorageType.ElementId: return parameter.AsElementId();
                default: return null;
            }
        }

        public static object GetParameterValue(this Element element, BuiltInParameter parameterId)
        {
            return GetParameterValue(GetParameter(element, parameterId));
        }

        public static object GetParameterValue(this Element element, string name)
        {
            return GetParameterValue(GetParameter(element, name));
        }

        public static object GetParameterValueInstaceOrType(Element element, string name)
        {
            Parameter parameter;
            // The found parameter is thrown away; use the out overload to learn which parameter
            // was read.
            return GetParameterValueInstaceOrType(element, name, out parameter);
        }

        public static object GetParameterValueInstaceOrType(Element element, string name, out Parameter parameter)
        {
            parameter = GetParameter_InstanceOrType(element, name);
            return GetParameterValue(parameter);
        }

        public static string GetParameterValueString(Element element, BuiltInParameter parameterId)
        {
            return GetParameterValueString(GetParameter(element, parameterId), true);
        }

        public static string GetParameterValueString(Element element, string name)
        {
            return GetParameterValueString(GetParameter(element, name), true);
        }

        /// <summary>
        /// The value as text: a string parameter's own text; otherwise the value formatted in display
        /// units (withUnits true: as Revit shows it, with the unit symbol; false: the number alone),
        /// an ElementId as its element's name.
        /// </summary>
        public static string GetParameterValueString(this Parameter parameter, bool withUnits)
        {
            if (parameter == null) return null;
            switch (parameter.StorageType)
            {
                case StorageType.String:
                    return parameter.AsString();
                case StorageType.Double:
                    if (withUnits) return parameter.AsValueString();
                    // The bare number is written in the current culture. At 304.8 mm per foot, a
                    // stored length of 1 in a document showing millimetres gives 304.8, or 304,8
                    // under a culture that uses a decimal comma.
                    return ConvertToDisplayUnits(parameter).ToString(CultureInfo.CurrentCulture);
                case StorageType.Integer:
                    // When AsValueString gives null, the raw integer is shown instead.
                    return withUnits ? (parameter.AsValueString() ?? parameter.AsInteger().ToString()) : parameter.AsInteger().ToString();
                case StorageType.ElementId:
                    // An ElementId value is shown as the name of the element it points to; when no
                    // element is found, for example for an invalid id, Revit's own value text is
                    // used.
                    Element element = GetParameterValueAsElement(parameter.Element.Document, parameter);
                    return element != null ? element.Name : parameter.AsValueString();
                default:
                    return null;
            }
        }

        public static double GetParameterValueAsDoubleNotNullable(this Parameter parameter)
        {
            // A missing parameter and an unparsable value both give 0, so a result of 0 cannot be
            // told apart from a real zero.
            if (parameter == null) return 0;
            switch (parameter.StorageType)
            {
                case StorageType.Double: return parameter.AsDouble();
                case StorageType.Integer: return parameter.AsInteger();
                case StorageType.String:
                    double value;
                    // Text is parsed with the invariant culture only and without thousands
                    // separators: "2.5" gives 2.5, while "2,5" fails and gives 0.
                    return double.TryParse(parameter.AsString(), NumberStyles.Float, CultureInfo.InvariantCulture, out value) ? value : 0;
                default: return 0;
            }
        }

        public static double GetParameterValueAsDoubleNotNullable(Element element, BuiltInParameter parameterId)
        {
            return GetParameterValueAsDoubleNotNullable(GetParameter(element, parameterId));
        }

        public static double GetParameterValueAsDoubleNotNullable(Element element, string name)
        {
            return GetParameterValueAsDoubleNotNullable(GetParameter(element, name));
        }

        /// <summary>True for a Yes/No (or any integer) parameter holding a non-zero value; false when missing.</summary>
        public static bool GetParameterValueAsBooleanNotNullable(Element element, string name)
        {
            Parameter parameter = GetParameter(element, name);
            // Only integer storage counts; a text parameter holding "1" or "Yes" still gives
            // false.
            return parameter != null && parameter.StorageType == StorageType.Integer && parameter.AsInteger() != 0;
        }

        public static int GetParameterValueAsInteger(this Element element, BuiltInParameter parameterId, int defaultValue)
        {
            Parameter parameter = GetParameter(element, parameterId);
            // A missing parameter, or one stored as anything other than an integer, gives
            // defaultValue.
            if (parameter == null || parameter.StorageType != StorageType.Integer) return defaultValue;
            return parameter.AsInteger();
        }

        public static Element GetParameterValueAsElement(Document document, Parameter parameter)
        {
            // Null unless the parameter stores an ElementId; an id with no element in the document
            // also gives null.
            if (document == null || parameter == null || parameter.StorageType != StorageType.ElementId) return null;
            return document.GetElement(parameter.AsElementId());
        }

        public static bool SetParameterValue(Element element, string name, object value)
        {
            return SetParameterValue(GetParameter(element, name), value);
        }

        public static bool SetParameterValue(Element element, BuiltInParameter parameterId, object value)
        {
            return SetParameterValue(GetParameter(element, parameterId), value);
        }

        /// <summary>
        /// Stores value (in internal units) converted to the parameter's storage type. False when the
        /// parameter is missing or read-only, or the value does not convert.
        /// </summary>
        public static bool SetParameterValue(Parameter parameter, object value)
        {
            // Null and DBNull values are refused, so a parameter cannot be cleared through this
            // method.
            if (parameter == null || parameter.IsReadOnly || value == null || value is DBNull) return false;
            switch (parameter.StorageType)
            {
                case StorageType.String:
                    // Text is written with the invariant culture, so 2.5 becomes "2.5" whatever
                    // the user's locale is.
                    return parameter.Set(Convert.ToString(value, CultureInfo.InvariantCulture));
                case StorageType.Double:
                    double number;
                    // The number is stored as it is, taken to be in internal units; the NonApi
                    // method converts from display units first.
                    if (!TryGetDouble(value, out number)) return false;
                    return parameter.Set(number);
                case StorageType.Integer:
                    int integer;
                    if (!TryGetInteger(value, out integer)) return false;
                    return parameter.Set(integer);
                case StorageType.ElementId:
                    ElementId id = value as ElementId;
                    if (id == null)
                    {
                        // An Element stands for its own id; a number or numeric text such as "123"
                        // becomes new ElementId(123).
                        if (value is Element) id = ((Element)value).Id;
                        else if (TryGetInteger(value, out integer)) id = new ElementId(integer);
                        else return false;
                    }
                    return parameter.Set(id);
                default:
                    return false;
            }
        }

        /// <summary>
        /// Stores a value given as the user sees it: numbers and numeric text in the document's display
        /// units for the parameter (converted to internal units), text with a unit symbol as Revit parses it.
        /// </summary>
        public static bool SetParameterValueNonApi(Document document, Parameter parameter, object value)
        {
            if (parameter == null || parameter.IsReadOnly || value == null || value is DBNull) return false;
            // Only doubles carry units, so all other storage types go straight to
            // SetParameterValue.
            if (parameter.StorageType != StorageType.Double) return SetParameterValue(parameter, value);
            double number;
            if (TryGetDouble(value, out number))
            {
                UnitType unitType = parameter.Definition.UnitType;
                // Without a unit type or a document, the number is stored unconverted.
                if (unitType != UnitType.UT_Undefined && document != null)
                    number = UnitUtils.ConvertToInternalUnits(number, document.GetUnits().GetFormatOptions(unitType).DisplayUnits);
                return parameter.Set(number);
            }
            string text = value as string;
            // Text that did not parse as a number, such as "3 m" with its unit symbol, is handed
            // to Revit's own parser; any other value gives false.
            return text != null && parameter.SetValueString(text);
        }

        /// <summary>Copies the value of the instance-or-type parameter fromName to the element's parameter toName.</summary>
        public static bool CopyParameterInstanceOrType(Element element, string fromName, string toName)
        {
            Parameter from = GetParameter_InstanceOrType(element, fromName);
            bool isTypeParameter = false;
            Parameter to = GetParameter_InstanceOrType(element, toName, ref isTypeParameter);
            // Either parameter may be found on the instance or on its type; if either is missing,
            // the result is false.
            if (from == null || to == null) return false;
            object value = GetParameterValue(from);
            // A non-text value copied into a text parameter is written as Revit's formatted text
            // with units, not as the bare internal number.
            if (to.StorageType == StorageType.String && from.StorageType != StorageType.String)
                value = GetParameterValueString(from, true);
            // All other pairs go through SetParameterValue, so a double copied into an integer
            // parameter is rounded and no unit conversion happens.
            return SetParameterValue(to, value);
        }

        private static double ConvertToDisplayUnits(Parameter parameter)
        {
            double value = parameter.AsDouble();
            UnitType unitType = parameter.Definition.UnitType;
            Document document = parameter.Element == null ? null : parameter.Element.Document;
            // Without a unit type or an owning document, the internal value is returned unchanged.
            if (unitType == UnitType.UT_Undefined || document == null) return value;
            return UnitUtils.ConvertFromInternalUnits(value, document.GetUnits().GetFormatOptions(unitType).DisplayUnits);
        }

        private static bool TryGetDouble(object value, out double number)
        {
            number = 0;
            // Text is tried in the current culture first, then in the invariant one: under a
            // culture with a decimal comma, "2,5" parses in the first step and "2.5" in the
            // second.
            if (value is string)
            {
                string text = ((string)value).Trim();
                return double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out number)
                    || double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
            }
            if (value is bool) { number = (bool)value ? 1 : 0; return true; }
            if (!(value is IConvertible)) return false;
            try { number = Convert.ToDouble(value, CultureInfo.InvariantCulture); return true; }
            catch (Exception) { return false; }
        }

        private static bool TryGetInteger(object value, out int integer)
        {
            integer = 0;
            // An ElementId gives its integer value, which lets SetParameterValue write ids into
            // integer parameters.
            if (value is ElementId) { integer = ((ElementId)value).IntegerValue; return true; }
            if (value is bool) { integer = (bool)value ? 1 : 0; return true; }
            double number;
            if (!TryGetDouble(value, out number)) return false;
            // Math.Round rounds halves to even: 2.5 gives 2 and 3.5 gives 4.
            integer = (int)Math.Round(number);
            return true;
        }
    }
}
