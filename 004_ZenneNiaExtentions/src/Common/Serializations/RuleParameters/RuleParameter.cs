/*
 * Holds one parameter entry in a shape XmlSerializer can store: name, caption, group, its value as
 * text and as a double, and how its grid cell offers choices. DataType is excluded from XML, so
 * DataTypeString carries it and SetDataType() or SetDataFromSerialization rebuild it after
 * loading. The SetDataSource methods turn KeyValues or DataSource into a DataGridView cell, and
 * SetValueDouble turns a Revit internal value into display text while keeping the raw double.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions.StorageClasses;
using ZenneNia.Extentions.Utilities;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.Common.Serializations.RuleParameters
{
    public class RuleParameter
    {
        public string Name;
        public string Caption;
        public string Group;
        public string Format = "{ 0, 0 }";
        public string ValueString;
        public bool ManualyAdded;

        public string ObjectDisplayName;

        [XmlIgnore]
        public string ToolTipDescription;
        [XmlIgnore]
        public Type DataType;
        public string DataTypeString;

        /// <summary>
        /// For Built In Parameters and userFamilyParameters - ComboBox With Type
        /// </summary>
        public List<KeyValue> KeyValues;

        /// <summary>
        /// Constraints
        /// </summary>
        public DataSourceData DataSource;
        public bool ReadOnly;
        public bool Separtator;
        public double ValueDouble;
        public UnitType? UnitType;
        public bool Hidden;

        public void AddKeyValue(string Key, string Value)
        {
            if (KeyValues == null)
            {
                KeyValues = new List<KeyValue>();
            }

            KeyValues.Add(
                    new KeyValue(Key, Value)
                    );
        }

        /// <summary>
        /// DataTypeString is the type's full name without the assembly, for example "System.Double"
        /// for typeof(double).
        /// </summary>
        public void SetDataType(Type type)
        {
            DataType = type;
            DataTypeString = type.ToString();
        }

        public void SetDataType()
        {
            // Type.GetType with a name that is not assembly-qualified finds only types in the
            // calling assembly or mscorlib and returns null otherwise.
            DataType = Type.GetType(DataTypeString);
        }

        /// <summary>
        /// KeyValues must be non-null, since the loop is not guarded. The caller's cell is replaced
        /// through ref by a combo box that stores each Key and shows the matching Value.
        /// </summary>
        public void SetDataSource(ref DataGridViewCell cell)
        {
            DataTable dataTable = new DataTable();
            dataTable.Columns.Add("Key");
            dataTable.Columns.Add("Value");
            foreach (var keyValue in KeyValues)
            {
                dataTable.Rows.Add(keyValue.Key, keyValue.Value);
            }

            DataGridViewComboBoxCell comboBox = new DataGridViewComboBoxCell();
            comboBox.DataSource = dataTable;
            comboBox.ValueMember = "Key";
            comboBox.DisplayMember = "Value";

            cell = comboBox;
        }

        /// <summary>
        /// DataSource must be non-null. Setting Sort changes the DefaultView of the DataSource's
        /// own table, so every other user of that view sees the same order.
        /// </summary>
        public void SetDataSource1(ref DataGridViewCell cell)
        {
            DataGridViewComboBoxCell comboBox = new DataGridViewComboBoxCell();
            if (DataSource.SortName != null)
            {
                DataSource.DataTable.DefaultView.Sort = DataSource.SortName;
            }

            comboBox.DataSource = DataSource.DataTable.DefaultView;
            comboBox.ValueMember = DataSource.ValueName;
            comboBox.DisplayMember = DataSource.DisplayName;

            cell = comboBox;
        }

        /// <summary>
        /// Unlike the other two, this keeps the caller's cell and only writes the joined text of
        /// DataSource into it, locked against editing.
        /// </summary>
        public void SetDataSource2(ref DataGridViewCell cell)
        {
            cell.Value = DataSource.ValueStrings_ToString();
            cell.ReadOnly = true;
        }

        /// <summary>
        /// ValueString gets the value converted to display units, while ValueDouble keeps the
        /// unconverted API value and UnitType records which conversion applies. If conversion
        /// throws, ValueString falls back to the raw value.
        /// </summary>
        public void SetValueDouble(Document _document, UnitType unitType, double valueDouble, bool useRevitRounding = false)
        {
            SetDataType(typeof(double));

            double valueDoubleArgument = 0;

            if (useRevitRounding)
            {
                try
                {
                    valueDoubleArgument = MyUnit.ConvertFromApiWithRounding(
                        valueDouble,
                       _document.GetUnits().GetFormatOptions(unitType).DisplayUnits,
                        unitType, _document);
                }
                catch
                {
                    valueDoubleArgument = valueDouble;
                }
            }
            else
            {
                try
                {
                    valueDoubleArgument = MyUnit.CovertFromAPI(_document, unitType, valueDouble);
                }
                catch
                {
                    valueDoubleArgument = valueDouble;
                }
            }

            this.ValueString = Convert.ToString(valueDoubleArgument);
            this.ValueDouble = valueDouble;
            this.UnitType = unitType;
        }

        /// <summary>
        /// Finds the DataSource rows whose ValueName column equals fieldValue and returns their
        /// ObjectValueName cell only when exactly one row matches; zero or several matches, or no
        /// DataSource table, give null.
        /// </summary>
        public object GetValueObject(string fieldValue)
        {
            try
            {
                if (this.DataSource != null && this.DataSource.DataTable != null)
                {
                    var dataView = DataSetUtilities.GetDataView(this.DataSource.DataTable, this.DataSource.ValueName, fieldValue);
                    if (dataView.Count == 1)
                    {
                        return dataView[0][this.DataSource.ObjectValueName];
                    }
                }
            }
            catch (Exception exc)
            {
                DebugUtils.WriteLine(" GetValueObject()  ", exc, this);
            }

            return null;
        }

        public void SetDataFromSerialization(Document document)
        {
            this.DataType = Type.GetType(this.DataTypeString);

            // Only unit values get ValueString rebuilt, from the stored raw double; if conversion
            // throws, the raw value is used.
            if (this.UnitType.HasValue)
            {
                UnitType unitType = this.UnitType.Value;

                var lValue = this.ValueDouble;
                try
                {
                    lValue = MyUnit.CovertFromAPI(document, unitType, this.ValueDouble);
                }
                catch
                { }

                // Math.Round defaults to rounding halves to even, e.g. 2.34567 becomes "2.346",
                // and ToString formats with the current culture.
                this.ValueString = Math.Round(lValue, 3).ToString();
            }
        }

        public void UpdateDataSource(string caption)
        {
            // The value is read from DataSource before Caption and the data type change.
            var value = DataSource.GetValueByDisplayName();

            Caption = caption;
            SetDataType(typeof(DataSourceData));
            ValueString = value;
        }
    }
}
