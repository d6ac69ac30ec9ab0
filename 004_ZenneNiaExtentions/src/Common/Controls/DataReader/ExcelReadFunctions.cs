/*
 * Loads the used range of one Excel worksheet into a DataTable and derives Revit parameter
 * descriptions from its columns. OpenExcelFileAndFormDataTable opens the file, shows a message box
 * if that fails, and runs the fill between Logger.Init and Logger.Show so messages logged while
 * reading are shown afterwards. FillDataTableWithData uses CreateDataTableColumns to turn the
 * header row into typed columns, then copies each later row and writes a new GUID into an extra
 * last column. ExtractParameterInfoByColumnNamesAndDataTypeFromExcelDataTable maps double columns
 * to millimetre lengths and all other columns to text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows.Controls;
using ZenneNia.ExcelReader;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;

using System.Windows.Forms;


namespace ZenneNia.Extentions.Common.Controls.DataReader
{
    public class ExcelReadFunctions
    {
        
        #region CommonRoutine
        public static DataTable OpenExcelFileAndExtractRequiredDataForDataReader(string excelFilePath, ref List<string> controlerFields ,ref Dictionary<string, DataReaderParameterInfo> dataReaderParameterInfo)
        {
            // Reset so the list holds only this file's headers; dataReaderParameterInfo is left
            // untouched when no table comes back.
            controlerFields = new List<string>();            
            DataTable dtxlsx = OpenExcelFileAndFormDataTable(excelFilePath, ref controlerFields);
            if (dtxlsx != null)
            {
                dataReaderParameterInfo = ExtractParameterInfoByColumnNamesAndDataTypeFromExcelDataTable(dtxlsx);
            }
            return dtxlsx;
        }

         /// <summary>
         /// Example: columns Name (string), Height (double) and the GUID column (string) give
         /// Height as Length, UT_Length, DUT_MILLIMETERS and the other two as Text with null units.
         /// A null or column-less table returns null.
         /// </summary>
         public static Dictionary<string, DataReaderParameterInfo> ExtractParameterInfoByColumnNamesAndDataTypeFromExcelDataTable(DataTable dt)
        {
            Dictionary<string, DataReaderParameterInfo> resCol = null;        
            if (dt != null && dt.Columns != null && dt.Columns.Count > 0)
            {
                resCol = new Dictionary<string,DataReaderParameterInfo>();
                foreach (DataColumn dataCol in dt.Columns)
                {
                    if (!resCol.ContainsKey(dataCol.ColumnName))
	                {   if (dataCol.DataType.Equals(typeof(double)))
                            resCol.Add(dataCol.ColumnName, new DataReaderParameterInfo(ParameterType.Length, UnitType.UT_Length, DisplayUnitType.DUT_MILLIMETERS));
                        else resCol.Add(dataCol.ColumnName, new DataReaderParameterInfo(ParameterType.Text, null, null));
	                }

                }
            }
            return resCol;
        }
         public static DataTable OpenExcelFileAndFormDataTable(string excelFilePath)
         {
             List<string> cf = null;
             return OpenExcelFileAndFormDataTable(excelFilePath, ref cf);
         }
         public static DataTable OpenExcelFileAndFormDataTable(string excelFilePath, ref List<string> controlerFields)
         {
             DataTable dt = null;
             EReaderPack pack = Commands.OpenExcel(excelFilePath);
             if (pack == null)
             {
                 System.Windows.Forms.MessageBox.Show(string.Format("Could not read {0} excel file", excelFilePath), ConfigAppDomain.GetComponentDisplayName(), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop);
                 return null;
             }
             Logger.Init(false, false, false);
             // dt is non-null once filling starts; after a duplicate header it holds the columns
             // read so far plus the GUID column and no rows.
             FillDataTableWithData(pack, ref dt, ref controlerFields);
             Logger.Show(true); Logger.Dispose();
             return dt;
         }
        /// <summary>
        /// Form DataTable from excel object that was read. might throw exceptions
        /// </summary>
        /// <param name="eRP">EReader excel object( within opened file)</param>
        /// <param name="dt">Output DataTable</param>
        /// <param name="controlerFields">list of strings for column names, List SHOULD ahve one one string added at the and, that indicates row Guid, normally it is equal "Guid"</param>
        public static void FillDataTableWithData(EReaderPack eRP, ref DataTable dt, ref List<string> controlerFields)
        {
            try
            {
                dt = new DataTable();
                EReaderWsheet sheet = eRP.Workbook.Worksheets[1];
                // Dimension bounds the used range, so empty margins of the sheet are not read.
                int startcol = sheet.Dimension.Start.Column;
                int endcol = sheet.Dimension.End.Column;
                int startrow = sheet.Dimension.Start.Row;
                int endrow = sheet.Dimension.End.Row;

                // The first used row is the header; data starts on the row below.
                if (!CreateDataTableColumns(startcol, endcol, startrow, sheet, ref dt, ref controlerFields)) return;
                startrow = startrow + 1;
                // One extra iteration fills the GUID column. With sheet columns 2 to 4, cells fill
                // table columns 0 to 2 and the fourth pass writes the GUID into column 3.
                endcol = endcol + 1;//Last column goes for GUIDS generation
                for (int iRow = startrow; iRow <= endrow; iRow++)
                {
                    DataRow row = dt.NewRow();
                    // Table index kept apart from jCol because the used range may start at any
                    // sheet column.
                    int iCol = 0;
                    for (int jCol = startcol; jCol <= endcol; jCol++)
                    {

                        if (jCol == endcol)
                        {
                            row[iCol] = Guid.NewGuid().ToString();//Add last col GUID
                            continue;
                        }
                        EReaderRange xlsDataElem = sheet.Cells[iRow, jCol];
                        if (dt.Columns[iCol].DataType.Equals(typeof(double)))
                        {
                            double value = 0;
                            try
                            {
                                // Text that does not parse leaves 0 in the cell without a log
                                // entry.
                                Double.TryParse(xlsDataElem.Text, out value);
                            }
                            catch (Exception ex)
                            {
                                Logger.WriteLine(string.Format("During value '{0}' parsing error occuered : {1}", xlsDataElem.Text, ex.Message));
                            }
                            row[iCol] = value;
                        }
                        else
                        {
                            row[iCol] = xlsDataElem.Text;

                        }
                        iCol++;
                    }
                    dt.Rows.Add(row);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("Unexpexted error occures during excel file read : {0}", ex.Message));

            }
        }
        /// <summary>
        /// Create datatable clms all other functions have to be finished within try catch block
        /// THis function must be finished within try catch block
        /// </summary>
        /// <param name="startcolumn"></param>
        /// <param name="endcolumn"></param>
        /// <param name="startrow"></param>
        /// <param name="sheet"></param>
        /// <param name="dt"></param>
        /// <param name="controlerFields"></param>
        /// <returns></returns>
        static bool CreateDataTableColumns(int startcolumn, int endcolumn, int startrow, EReaderWsheet sheet, ref DataTable dt, ref List<string> controlerFields)
        {
            bool success = true;
            if (controlerFields == null)
            {
                controlerFields = new List<string>();                
            }
            for (int iCol = startcolumn; iCol <= endcolumn; iCol++)
            {
                // A column is typed double only if the header cell's number format string itself
                // parses as a number, so "0.00" gives Double and "General" gives String.
                EReaderRange erRange = sheet.Cells[startrow, iCol];
                if (dt.Columns.Contains(erRange.Text))
                {
                    // Stops at the first duplicate; the GUID column is still added below and false
                    // makes the caller skip all rows.
                    success = false;
                    Logger.WriteLine(string.Format("Excel file contains dublicated column names - '{0}'", erRange.Text));
                    break;
                }
                double _v1 = 0;
                // Only sheet headers go into the list; the GUID column name is not added here.
                controlerFields.Add(erRange.Text);
                if (Double.TryParse(erRange.Style.Numberformat.Format, out  _v1))
                {
                    dt.Columns.Add(erRange.Text, typeof(System.Double));

                }
                else
                {
                    dt.Columns.Add(erRange.Text, typeof(System.String));
                }
            }
            // Always the last column, matching the extra pass in FillDataTableWithData.
            dt.Columns.Add(DataReaderGlobalParameters.columnName_Guid, typeof(string));
            return success;
        }
        
        #endregion
    }
}
