/*
 * Stores a formula definition as XML in an element's text parameter and evaluates it for each
 * element. Definitions are read in bulk from an XML file of FormulaCalculator entries, filtered by
 * ParameterName. A single definition is read from, or written to, the element parameter named by
 * FormulaDataParameterName. Calculate ties these together: the file entry names the parameter that
 * holds each element's own serialized FormulaData, and that copy's normative items and formula
 * feed a CalculateValue evaluator whose single result is written to the target parameter.
 * NormativeDataItem carries one named value together with its source and unit fields.
 */
using System.Collections.Generic;
using ZenneNia.Extentions.CalculateValue;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils;
using TelveTor.Utilities.SerializationUtils;
using Autodesk.Revit.DB;
using System;
using System.Reflection;
using System.Linq;

namespace ZenneNia.Extentions.Common.FormulaCalculator
{
    public class FormulaData
    {
        public string ParameterName;
        public string FormulaDataParameterName;
        public string Formula;
        public List<Variable> Variables;
        public NormativeData NormativeData;

        /// <summary>
        /// Copies the three string fields and gives the copy a new, empty Variables list, so
        /// variables are never carried over. When includeNormativeData is true, each normative item
        /// is copied into a new list through the NormativeDataItem copy constructor, so the copy
        /// does not share item objects with the source. When it is false, the copy's NormativeData
        /// stays null.
        /// </summary>
        public FormulaData Clone(bool includeNormativeData)
        {
            var result = new FormulaData
            {
                ParameterName = this.ParameterName,
                FormulaDataParameterName = this.FormulaDataParameterName,
                Formula = this.Formula,
                Variables = new List<Variable>()
            };

            if (includeNormativeData)
            {
                result.NormativeData = new NormativeData
                {
                    NormativeDataItems = new List<NormativeDataItem>()
                };

                // Reads this.NormativeData.NormativeDataItems directly, so includeNormativeData =
                // true requires both to be non-null on the source.
                foreach (var item in this.NormativeData.NormativeDataItems)
                {
                    result.NormativeData.NormativeDataItems.Add(new NormativeDataItem(item));
                }
            }

            return result;
        }

        /// <summary>
        /// Writes this object's XML to the element parameter named by FormulaDataParameterName and
        /// returns the setter's result. Any exception is logged and yields false.
        /// </summary>
        public bool Serialize(Element element)
        {
            try
            {
                var xmlString = Utilities.Serializer.SerializeXml(this);
                return ParameterUtils.SetParameterValue(element, FormulaDataParameterName, xmlString);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Serialize(Autodesk.Revit.DB.Element element)  ", ex);
            }

            return false;
        }


        /// <summary>
        /// Reads from an explicitly named parameter rather than from FormulaDataParameterName.
        /// Returns null when the parameter text is null or empty, when the XML does not yield a
        /// FormulaData, or when reading or parsing throws.
        /// </summary>
        public static FormulaData Deserialize(Element element, string parameterName)
        {
            try
            {
                var xmlString = ParameterUtils.GetParameterValueString(element, parameterName);
                if (!string.IsNullOrEmpty(xmlString))
                {
                    return Serializer.DeserializeXml(xmlString, typeof(FormulaData)) as FormulaData;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Deserialize(Autodesk.Revit.DB.Element element, string parameterName)  ", ex);
            }

            return null;
        }

        /// <summary>
        /// Loads the whole calculator definition file, whose path is resolved from assembly,
        /// document and FileName. It keeps only the entries whose ParameterName equals
        /// parameterName by plain string equality, so matching is case-sensitive.
        /// </summary>
        public static List<FormulaData> GetFormulaData(Assembly assembly, Document document, string FileName, string parameterName)
        {
            var productsFilterFilePath = Utilities.ProgramData.GetFullPath(assembly, document, FileName);
            var formulaCalculator = Serializer.DeserializeXml(typeof(FormulaCalculator), productsFilterFilePath, false) as FormulaCalculator;

            var list = formulaCalculator.FormulaDataList.Where(item => item.ParameterName == parameterName).ToList();
            return list;
        }

        public static void Calculate(Assembly assembly, Document document, string FileName, string parameterName, List<Element> elements)
        {
            var FormulaData = GetFormulaData(assembly
                , document
                , FileName
                , parameterName);

            // Zero matching definitions and several matching definitions both return silently. For
            // example, two file entries for the same parameter name mean that nothing is
            // calculated.
            if (FormulaData.Count != 1)
            {
                return;
            }

            var item = FormulaData[0];

            // The file entry only supplies the name of the parameter that holds each element's
            // serialized FormulaData. The formula, the normative values and the target
            // ParameterName all come from that per-element copy.
            string formulaDataParameterName = item.FormulaDataParameterName;
            foreach (var element in elements)
            {
                var xmlString = ParameterUtils.GetParameterValueString(element, formulaDataParameterName);
                // Elements without stored formula text are skipped, as are elements whose text
                // does not deserialize to a FormulaData.
                if (!string.IsNullOrEmpty(xmlString))
                {
                    var formulaData = Serializer.DeserializeXml(xmlString, typeof(FormulaData)) as FormulaData;
                    if (formulaData != null)
                    {
                        // Each normative item becomes a name key with a null value, plus a
                        // one-element list holding its Value, appended in item order. An element
                        // whose items repeat a name makes Dictionary.Add throw.
                        var normativeValues = new Dictionary<string, object>();
                        var normativeValuesList = new List<List<object>>();
                        foreach (var normativeItem in formulaData.NormativeData.NormativeDataItems)
                        {
                            normativeValues.Add(normativeItem.Name, null);
                            var normativeValueList = new List<object>();
                            normativeValueList.Add(normativeItem.Value);
                            normativeValuesList.Add(normativeValueList);
                        }

                        var calculateValue = new CalculateValue.CalculateValue
                            (normativeValues, normativeValuesList,StorageType.Double);

                        calculateValue.TextBoxParametersCalculateFormula.Text = formulaData.Formula;
                        calculateValue.Calculate();

                        var doubleValues = calculateValue.SelectedCalculatedValues;
                        // Only a single result is written. For example, a formula yielding no
                        // value, or two values, leaves the element's parameter unchanged.
                        if (doubleValues.Count == 1)
                        {
                            var value = Convert.ToDouble(doubleValues[0]);
                            ParameterUtils.SetParameterValue(element, formulaData.ParameterName, value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Linear search that returns the first item whose Name matches exactly. It returns null
        /// when no item matches, or when NormativeData or its list is null, because the resulting
        /// exception is caught and logged.
        /// </summary>
        public NormativeDataItem GetItem(string name) 
        {
            try
            {
                foreach (var item in NormativeData.NormativeDataItems)
                {
                    if (item.Name == name)
                    {
                        return item;
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }

            return null;
        }
    }

    public class NormativeData
    {
        public List<NormativeDataItem> NormativeDataItems;
    }

    /// <summary>
    /// One named normative value. Value is nullable, so an item can exist without a number.
    /// </summary>
    public class NormativeDataItem
    {
        public string Name;
        public double? Value;
        public NormativeDataItemSource Source;
        public string FileName;

        public BuiltInParameter? BuiltInParameter;
        public DisplayUnitType? CalculationDisplayUnitType;
        public string CalculationUnit;

        public NormativeDataItem()
        {

        }

        /// <summary>
        /// Copies all seven fields, as Clone does through the parameterless constructor.
        /// </summary>
        public NormativeDataItem(NormativeDataItem item)
        {
            Name = item.Name;
            Value = item.Value;
            Source = item.Source;
            FileName = item.FileName;
            CalculationUnit = item.CalculationUnit;
            BuiltInParameter = item.BuiltInParameter;
            CalculationDisplayUnitType = item.CalculationDisplayUnitType;
        }

        public NormativeDataItem Clone() 
        {
            var item = new NormativeDataItem();
            item.Name = this.Name;
            item.Value = this.Value;
            item.Source = this.Source;
            item.FileName = this.FileName;

            item.CalculationUnit = this.CalculationUnit;
            item.BuiltInParameter = this.BuiltInParameter;
            item.CalculationDisplayUnitType = this.CalculationDisplayUnitType;

            return item;
        }
    }

    public class Variable
    {
    }
}
