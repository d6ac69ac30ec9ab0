using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Utilities;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.Common.Serializations.RuleParameters
{
    /// <summary>
    /// The parameters of one rule, edited as rows of a grid (ToDataTable, Refresh) and kept as XML
    /// under the add-in's application data folder. Values are text (ValueString); numbers with a
    /// unit are shown in the document's display units, ValueDouble keeps the internal value.
    /// </summary>
    public class RuleParameterSet
    {
        /// <summary>
        /// The table of the values picked from a data set source (see DataSourceData.SetData).
        /// </summary>
        public static string Selected_TableName = "Selected";

        public List<RuleParameter> RuleParameters;
        public string SerializationName;
        public int CaptionWidth;
        public int ValueWidth;

        /// <summary>
        /// Captions and pictures of the parameters from a resource table.
        /// </summary>
        [XmlIgnore]
        public RuleParameterSetResourceManager Resource;

        #region Serialization

        /// <summary>
        /// Writes the set to name + ".xml".
        /// </summary>
        public void Serialize(string name)
        {
            ApplicationData.SerializeXml(this, name + ".xml");
        }

        /// <summary>
        /// Reads a set from the file; null when it is missing or unreadable.
        /// </summary>
        public static RuleParameterSet Deserialize(string fileName)
        {
            RuleParameterSet set = Read(fileName);
            if (set != null)
                set.SetDataFromSerialization(null, null);
            return set;
        }

        /// <summary>
        /// Reads the set written by Serialize(name), in the sub-folder when one is given, else
        /// takes defaultSet. Unit values are shown in the document's display units; parameters with
        /// a data source are bound to the table of that name in dataSet.
        /// </summary>
        public static RuleParameterSet Deserialize(string name, string folder, DataSet dataSet, Document document, RuleParameterSet defaultSet)
        {
            string fileName = name + ".xml";
            if (!string.IsNullOrEmpty(folder))
                fileName = Path.Combine(folder, fileName);

            RuleParameterSet set = Read(fileName) ?? defaultSet;
            if (set != null)
                set.SetDataFromSerialization(dataSet, document);
            return set;
        }

        private static RuleParameterSet Read(string fileName)
        {
            try
            {
                return ApplicationData.DeserializeXml(typeof(RuleParameterSet), fileName, true) as RuleParameterSet;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" RuleParameterSet.Deserialize  ", ex);
            }
            return null;
        }

        internal void SetDataFromSerialization(DataSet dataSet, Document document)
        {
            if (RuleParameters == null)
                return;
            foreach (RuleParameter parameter in RuleParameters)
            {
                if (parameter.DataTypeString != null)
                {
                    if (document != null)
                        parameter.SetDataFromSerialization(document);
                    else
                        parameter.SetDataType();
                }

                if (parameter.DataSource != null && dataSet != null && parameter.DataSource.DataTableName != null
                    && dataSet.Tables.Contains(parameter.DataSource.DataTableName))
                {
                    parameter.DataSource.SetData(dataSet.Tables[parameter.DataSource.DataTableName], Selected_TableName);
                }
            }
        }

        #endregion

        #region Grid

        /// <summary>
        /// An empty Id/Name table for the choices of a parameter with key values.
        /// </summary>
        public static DataTable GetKeyValuesDataTable()
        {
            DataTable table = new DataTable("KeyValues");
            table.Columns.Add("Id");
            table.Columns.Add("Name");
            return table;
        }

        /// <summary>
        /// One row per parameter: Name, the RuleParameter itself, Caption and Value. With a
        /// document, unit values are shown from their internal value. A data source parameter
        /// with no value yet shows its source's first value; a boolean one holds a bool for its
        /// check box (a check box shows a bool as ticked or not, not the text "True").
        /// </summary>
        public DataTable ToDataTable(Document document)
        {
            DataTable table = new DataTable("RuleParameters");
            table.Columns.Add("Name");
            table.Columns.Add("RuleParameter", typeof(RuleParameter));
            table.Columns.Add("Caption");
            table.Columns.Add("Value", typeof(object));

            foreach (RuleParameter parameter in RuleParameters)
            {
                if (document != null && parameter.UnitType.HasValue)
                    parameter.SetValueDouble(document, parameter.UnitType.Value, parameter.ValueDouble);

                object value = parameter.ValueString;
                if (string.IsNullOrEmpty(parameter.ValueString) && parameter.DataSource != null)
                    value = parameter.DataSource.GetValue4Cell()?.ToString();
                if (parameter.DataType == typeof(bool) && bool.TryParse(parameter.ValueString, out bool ticked))
                    value = ticked;

                table.Rows.Add(parameter.Name, parameter, parameter.Caption, value);
            }
            return table;
        }

        /// <summary>
        /// Takes the values of a table made by ToDataTable back into the parameters. A data
        /// source parameter also selects the row of its value; with a document, unit values also
        /// get their internal value back.
        /// </summary>
        public void Refresh(DataTable table, Document document)
        {
            foreach (DataRow row in table.Rows)
            {
                RuleParameter parameter = row["RuleParameter"] as RuleParameter;
                if (parameter == null)
                    continue;

                parameter.ValueString = row["Value"] is DBNull ? null : row["Value"].ToString();

                if (parameter.DataSource != null && parameter.DataSource.DataSourceType != DataSourceDataType.DataSet)
                    parameter.DataSource.SetSelectedDisplayName(parameter.ValueString);

                double value;
                if (document != null && parameter.UnitType.HasValue && TryParse(parameter.ValueString, out value))
                    parameter.ValueDouble = MyUnit.CovertToAPI(value, document, parameter.UnitType.Value);
            }
        }

        /// <summary>
        /// Puts the named parameters first, in the given order; the others follow as they were.
        /// </summary>
        public void SetRulesOrder(List<string> names)
        {
            var ordered = new List<RuleParameter>();
            foreach (string name in names)
                ordered.AddRange(RuleParameters.Where(x => x.Name == name));
            ordered.AddRange(RuleParameters.Where(x => !names.Contains(x.Name)));
            RuleParameters = ordered;
        }

        public void SetHidden(string name)
        {
            RuleParameter parameter = GetRuleParameter(name);
            if (parameter != null)
                parameter.Hidden = true;
        }

        public void SetCaption(string name, string caption)
        {
            RuleParameter parameter = GetRuleParameter(name);
            if (parameter != null)
                parameter.Caption = caption;
        }

        public void SetToolTip(string name, string toolTip)
        {
            RuleParameter parameter = GetRuleParameter(name);
            if (parameter != null)
                parameter.ToolTipDescription = toolTip;
        }

        /// <summary>
        /// The visible values as "Caption: value; ...", for a grid cell.
        /// </summary>
        public override string ToString()
        {
            if (RuleParameters == null)
                return string.Empty;
            return string.Join("; ", RuleParameters.Where(x => !x.Hidden && !x.Separtator)
                .Select(x => x.Caption + ": " + x.ValueString));
        }

        #endregion

        #region Parameters

        public RuleParameter GetRuleParameter(string name)
        {
            return RuleParameters == null ? null : RuleParameters.Find(x => x.Name == name);
        }

        public void RemoveRuleParameter(string name)
        {
            RuleParameters.RemoveAll(x => x.Name == name);
        }

        /// <summary>
        /// A length or other unit value, given in internal units and shown in display units.
        /// </summary>
        public RuleParameter AddRuleParameter(Document document, string name, string caption, UnitType unitType, double value, string format,
            bool useRevitRounding = false, bool readOnly = false)
        {
            RuleParameter parameter = new RuleParameter();
            parameter.Name = name;
            parameter.Caption = caption;
            parameter.Format = format;
            parameter.SetValueDouble(document, unitType, value, useRevitRounding);
            parameter.ReadOnly = readOnly;
            RuleParameters.Add(parameter);
            return parameter;
        }

        /// <summary>
        /// A choice of one row of the table: shown by displayName, stored by valueName.
        /// </summary>
        public RuleParameter AddRuleParameter(string name, string caption, DataTable dataTable, string displayName, string valueName,
            string sortName, string objectValueName, string valueString)
        {
            DataSourceData dataSource = new DataSourceData(dataTable, displayName, valueName, sortName, objectValueName);
            return AddDataSourceParameter(name, caption, dataSource, valueString);
        }

        /// <summary>
        /// A choice of several rows of the table, picked into the Selected table of its data set
        /// (empty at first).
        /// </summary>
        public RuleParameter AddRuleParameter1(string name, string caption, DataTable dataTable, string displayName, string valueName,
            string sortName, string objectValueName, string valueString)
        {
            DataSet dataSet = new DataSet();
            dataSet.Tables.Add(dataTable.Copy());
            DataSourceData dataSource = new DataSourceData(dataSet, displayName, valueName, sortName, objectValueName);
            dataSource.SetData(dataTable, Selected_TableName);
            return AddDataSourceParameter(name, caption, dataSource, valueString);
        }

        private RuleParameter AddDataSourceParameter(string name, string caption, DataSourceData dataSource, string valueString)
        {
            RuleParameter parameter = new RuleParameter();
            parameter.Name = name;
            parameter.Caption = caption;
            parameter.DataSource = dataSource;
            parameter.SetDataType(typeof(DataSourceData));
            parameter.ValueString = valueString;
            RuleParameters.Add(parameter);
            return parameter;
        }

        /// <summary>
        /// A plain number, kept rounded to 3 decimals.
        /// </summary>
        public RuleParameter AddRuleParameterDouble(string name, string caption, double value)
        {
            RuleParameter parameter = new RuleParameter();
            parameter.Name = name;
            parameter.Caption = caption;
            parameter.ValueString = Math.Round(value, 3).ToString();
            parameter.SetDataType(typeof(double));
            RuleParameters.Add(parameter);
            return parameter;
        }

        /// <summary>
        /// A choice of the Id/Name rows of the table (see GetKeyValuesDataTable), in the order of
        /// its default view or of its rows.
        /// </summary>
        public RuleParameter AddRuleParameterWithKeyValues(string name, string caption, string valueString, DataTable keyValues, bool useDefaultView)
        {
            RuleParameter parameter = new RuleParameter();
            parameter.Name = name;
            parameter.Caption = caption;
            parameter.ValueString = valueString;
            parameter.SetDataType(typeof(string));
            IEnumerable<DataRow> rows = useDefaultView
                ? keyValues.DefaultView.Cast<DataRowView>().Select(x => x.Row)
                : keyValues.Rows.Cast<DataRow>();
            foreach (DataRow row in rows)
                parameter.AddKeyValue(row["Id"].ToString(), row["Name"].ToString());
            RuleParameters.Add(parameter);
            return parameter;
        }

        #endregion

        #region Values

        public string GetValueString(string name)
        {
            RuleParameter parameter = GetRuleParameter(name);
            return parameter == null ? null : parameter.ValueString;
        }

        public string GetValueString(BuiltInParameter builtInParameter)
        {
            return GetValueString(builtInParameter.ToString());
        }

        /// <summary>
        /// The number as written, or defaultValue when the parameter is missing or holds no number.
        /// </summary>
        public double GetValueDouble(string name, double defaultValue)
        {
            double value;
            return TryParse(GetValueString(name), out value) ? value : defaultValue;
        }

        /// <summary>
        /// The value written in the document's display units, in internal units; defaultValue
        /// when the parameter is missing or holds no number.
        /// </summary>
        public double GetValueDouble(Document document, UnitType unitType, string name, double defaultValue)
        {
            double value;
            if (!TryParse(GetValueString(name), out value))
                return defaultValue;
            return MyUnit.CovertToAPI(value, document, unitType);
        }

        /// <summary>
        /// The internal value of a unit parameter (ValueDouble); defaultValue when it is missing.
        /// </summary>
        public double GetValueDouble1(string name, double defaultValue)
        {
            RuleParameter parameter = GetRuleParameter(name);
            return parameter == null ? defaultValue : parameter.ValueDouble;
        }

        public int GetValueInteger(string name, int defaultValue)
        {
            int value;
            return int.TryParse(GetValueString(name), out value) ? value : defaultValue;
        }

        /// <summary>
        /// False when the parameter is missing or holds no boolean.
        /// </summary>
        public bool GetValueBoolean(string name)
        {
            bool value;
            return bool.TryParse(GetValueString(name), out value) && value;
        }

        public bool GetValueBoolean(BuiltInParameter builtInParameter)
        {
            return GetValueBoolean(builtInParameter.ToString());
        }

        private static bool TryParse(string text, out double value)
        {
            return double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value);
        }

        #endregion
    }
}
