/*
 * Wraps a DataTable, and in DataSet mode a DataSet, as a lookup source keyed by three column
 * names. Rows are found by their DisplayName column. The ValueName column supplies string values
 * and the ObjectValueName column supplies raw objects. SelectedDisplayName holds the current
 * choice: SetSelectedDisplayName sets it from a value, and GetValueByDisplayName and GetValue4Cell
 * turn it back into a value. SetData rebuilds the DataSet from ValueStrings. The lookup methods
 * log errors through DebugUtils and return null instead of throwing.
 */
using System;
using System.Xml.Serialization;
using TelveTor.DebugUtilities;
using System.Data;
using Autodesk.Revit.DB;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using System.ComponentModel;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common
{
    public class DataSourceData 
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to rebuild the object, and this
        /// one leaves every field unset.
        /// </summary>
        public DataSourceData()
        {
            //Constructor
        }

      
        /// <summary>
        /// Keeps the caller's table itself, not a copy, and leaves ValueStrings null. A null
        /// DataTable throws when its TableName is read.
        /// </summary>
        public DataSourceData(System.Data.DataTable DataTable, string DisplayName, string ValueName, string SortName, string ObjectValueName)
        {
            //Constructor  
            this.DataTable = DataTable;
            this.DataTableName = DataTable.TableName;
            this.DisplayName = DisplayName;
            this.ValueName = ValueName;
            this.SortName = SortName;
            this.ObjectValueName = ObjectValueName;
        }


   
        public DataSourceData(DataSet DataSet, string DisplayName, string ValueName, string SortName, string ObjectValueName)
        {
            //Constructor  
            this.DataSet = DataSet;
            // Works on a copy of the first table. DataTableName comes from the copy, which keeps
            // the same name.
            this.DataTable = DataSet.Tables[0].Copy();//клонируем дочернюю таблицу      
            this.DataTableName = DataTable.TableName;

            this.DisplayName = DisplayName;
            this.ValueName = ValueName;
            this.SortName = SortName;
            // The sort is set on the DataSet's own table, found by that shared name, and not on
            // the copy. If SortName names a column the table does not have, this line throws.
            this.DataSet.Tables[DataTableName].DefaultView.Sort = this.SortName;
            this.ObjectValueName = ObjectValueName;
            ValueStrings = new List<string>();
            this.DataSourceType = DataSourceDataType.DataSet;
        }

        /// <summary>
        /// DataTable and DataSet are not written by XML serialization, so after loading they are
        /// null until they are set again.
        /// </summary>
        [XmlIgnore]
        public DataTable DataTable;
        [XmlIgnore]
        public DataSet DataSet;

        public string DataTableName;
        public string DisplayName;
        public string ValueName;
        public string SortName;
        public string ObjectValueName;

        /// <summary>
        /// Выбранное значение в DataElement или DataElementPopup
        /// </summary>
        public string SelectedDisplayName;

        //Список значений, которые принадлежат данной группе
        public List<string> ValueStrings;

        public DataSourceDataType DataSourceType;

 
        /// <summary>
        /// Returns the ValueName text only when the view for SelectedDisplayName has exactly one
        /// row. No match, several matches, or any error give null.
        /// </summary>
        public string GetValueByDisplayName()
        {
            try
            {
                System.Data.DataView dataView = DataSetUtilities.GetDataView(DataTable, DisplayName, SelectedDisplayName);
                if (dataView != null)
                {
                    if (dataView.Count == 1)
                    {
                        string FormulaValue = dataView[0][ValueName].ToString();
                        return FormulaValue;
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetValueByDisplayName()  ", ex, this);
            }
            return null;
        }


        /// <summary>
        /// Unlike GetValueByDisplayName, this takes the first row when several match. It returns
        /// the ObjectValueName cell as an object, which is DBNull.Value for an empty cell.
        /// </summary>
        public object GetObjectValueByName(string fieldValue)
        {
            try
            {
                DataView dataView = DataSetUtilities.GetDataView(DataTable, DisplayName, fieldValue);
                if (dataView != null && dataView.Count > 0)
                {
                    object FormulaValue = dataView[0][this.ObjectValueName];
                    return FormulaValue;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetValueByDisplayName()  ", ex, this);
            }
            return null;
        }

        /// <summary>
        /// Same lookup as GetObjectValueByName, but keyed by SelectedDisplayName.
        /// </summary>
        public object GetObjectValueBySelectedDisplayName()
        {
            try
            {
                DataView dataView = DataSetUtilities.GetDataView(DataTable, DisplayName, SelectedDisplayName);
                if (dataView != null && dataView.Count > 0)
                {
                    object FormulaValue = dataView[0][this.ObjectValueName];
                    return FormulaValue;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetValueByDisplayName()  ", ex, this);
            }
            return null;
        }

        /// <summary>  
        /// Вывод Списка строковых значений в текстовую строку
        /// </summary>  
        public string ValueStrings_ToString()
        {
            // Every value is followed by a semicolon, including the last one, so ["A","B"] gives
            // "A;B;". A null or empty list gives "".
            try
            {
                string outputText = "";
                if (ValueStrings != null && ValueStrings.Count > 0)
                {
                    foreach (string valStr in ValueStrings)
                    {
                        outputText += valStr + ";";
                    }
                    return outputText;
                }
                else
                {
                    return outputText;
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return "";
        }

        /// <summary>
        /// A new DataSet is built only in DataSet mode, but DataTable is replaced with the passed
        /// table in every mode.
        /// </summary>
        public void SetData(DataTable dataTable, string Selected_TableName)
        {
            if (DataSourceType == DataSourceDataType.DataSet)
            {
                DataSet dsXLS = new DataSet("Data");
                // dt copies the schema and the rows, while dtClone copies only the schema.
                // Renaming the clone lets both tables sit in one DataSet. If Selected_TableName
                // equals dt's name, adding the clone throws.
                DataTable dt = dataTable.Copy();//клонируем родительскую таблицу 
                DataTable dtClone = dt.Clone();//клонируем дочернюю таблицу
                dtClone.TableName = Selected_TableName;//Присваеваем таблице parent имя дочерней таблицы для делания выборки по нему

                // ValueStrings must not be null here. Values with no row matching DisplayName are
                // skipped.
                foreach (string ValueStringItem in ValueStrings)
                {
                    DataRow dataRow = DataSetUtilities.GetDataRow(dt, DisplayName, ValueStringItem);
                    if (dataRow!=null)
                    {
                        DataSetUtilities.MoveDataRow(ref dataRow, ref dtClone);
                    }
                }

                dsXLS.Tables.Add(dt);
                dsXLS.Tables.Add(dtClone);
                // Commits the pending row changes in both tables, so rows left by the move count
                // as unchanged.
                dsXLS.AcceptChanges();
                DataSet = dsXLS;

                try
                {
                    // A SortName the table rejects is ignored here, whereas the DataSet
                    // constructor would throw on it.
                    if (!string.IsNullOrEmpty(SortName))
                    {
                        dt.DefaultView.Sort = SortName;
                    }
                }
                catch{}
            }

            // The stored table is the caller's original, not dt, so rows moved out of dt are still
            // present in it.
            this.DataTable = dataTable;
        }

        /// <summary>  
        /// Установка выбранной строки данных по Value
        /// </summary>  
        public void SetSelectedDisplayName(string value)
        {
            try
            {
                // A combo cell may hand back the picked item's display text (Mono): it stands for
                // that item's value.
                DataRow picked = DataSetUtilities.GetDataRow(DataTable, DisplayName, value);
                // When the value matches a display name, it is first swapped for that row's
                // ValueName text. For example, "Steel" in a row whose value is "12" becomes "12".
                if (picked != null)
                    value = picked[ValueName].ToString();
                System.Data.DataView dataView = DataSetUtilities.GetDataView(DataTable, this. ValueName, value);
                if (dataView != null)
                {
                    // The selection changes only when exactly one row has this value; otherwise
                    // the earlier selection stays.
                    if (dataView.Count == 1)
                   {
                        this.SelectedDisplayName = dataView[0][DisplayName].ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetValueByDisplayName()  ", ex, this);
            }
        }

        /// <summary>  
        /// Получение значения для ячейки
        /// </summary>  
        public object GetValue4Cell(){
            try
            {
                // В списке значений первый раз окно открывается пустым
                // т.к. заранее не знаем значение. Надо присваивать по умолчанию первый раз
                string anyway_value = GetValueByDisplayName();
                // When the selection gives nothing, for example when SelectedDisplayName is still
                // null on first open, the first row in SortName order becomes the default. An
                // empty table still gives null.
                if (anyway_value == null && DataTable != null)
                {
                    try
                    {
                        // An empty filter keeps all current rows. If SortName is invalid, the
                        // constructor throws, the catch swallows it, and null is returned.
                        System.Data.DataView dataView = new DataView(DataTable, "", this.SortName, System.Data.DataViewRowState.CurrentRows);
                        if (dataView.Count > 0)
                        {
                            return dataView[0][ValueName];
                        }
                    }
                    catch{}
                }
                return anyway_value;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return null;
        }
    }
}
