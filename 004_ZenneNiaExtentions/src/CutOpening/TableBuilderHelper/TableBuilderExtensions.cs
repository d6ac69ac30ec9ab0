using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Xml.Serialization;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

using ZenneNia.Extentions.BIDGUI.Utils;
using ZenneNia.Extentions.CutOpening.PersistenceData;
using TelveTor.Utilities;
using TelveTor.ElementUtils;
using TelveTor.DebugUtilities;
using TelveTor.MepUtils;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Openings;
using ZenneNia.UnitUtilities;
using ZenneNia.Extentions.Common.Enums;
using ZenneNia.Extentions.Common.Controls;

using RevitApplication = Autodesk.Revit.ApplicationServices.Application;
using BidElement = Autodesk.Revit.DB.Element;
using Autodesk.Revit.DB.Mechanical;

namespace ZenneNia.Extentions.CutOpening.TableBuilderHelper
{
    using Autodesk.Revit.DB.Plumbing;
    using System.Windows.Forms;

    /// <summary>
    /// Содержит общие и упрощенные методы для заполнения строк таблицы окон BID
    /// </summary>
    public class TableBuilderExtensions
    {
        /// <summary>
        /// Добавить на таблицу результатов BIDTable колонки с идентификаторами строки и пары пересечения
        /// </summary>
        /// <param name="dt">Таблица BID</param>
        /// <param name="doc">Документ Revit</param>
        public static void AddStructuralOpeningsData(System.Data.DataTable dt, Document doc)
        {
            // A null table is ignored; an empty one still gets the two identifier columns, so
            // later lookups by column name succeed.
            if(dt != null)
            {
                AddGuidsAdditionalColumns(dt);
                if(dt.Rows.Count > 0)
                {
                    foreach(DataRow row in dt.Rows)
                    {
                        var elInfo = BidDataUtils.GetElementInfoFromDataGridRow(row);
                        if(elInfo != null)
                        {
                            // Each call assigns a fresh pseudo-identifier, so running this twice
                            // on the same table changes every row's identifier.
                            row[GlobalConstantsBid.ColumnName_COPseudoUID] = Guid.NewGuid().ToString();
                            // A row whose AdditionalData is not an ElementPair gets an empty pair
                            // identifier.
                            row[Constants.ColumnName_PairGuid] = (elInfo.AdditionalData as ElementPair)?.PairGuid ?? (object)DBNull.Value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Добавить на таблицу результатов колонки с общими данными отверстий и заполнить их.
        /// </summary>
        /// <param name="dt">Таблица BID</param>
        /// <param name="doc">Документ Revit</param>
        public static void AddReadHtmlMainOpeningsData(DataTable dt, Document doc)
        {
            if(dt != null)
            {
                // Columns must exist before the loop writes into them by name; the helper adds
                // only those missing, so repeated calls are harmless.
                AddReaderAdditionalColumns(dt);
                if(dt.Rows.Count > 0)
                {
                    foreach(DataRow row in dt.Rows)
                    {
                        var elInfo = BidDataUtils.GetElementInfoFromDataGridRow(row);
                        if(elInfo != null)
                        {
                            row[GlobalConstantsBid.ColumnName_COPseudoUID] = Guid.NewGuid().ToString();
                            row[Constants.ColumnName_PairGuid] = (elInfo.AdditionalData as ElementPair).PairGuid;
                            // Shape, offsets and marking are filled only for rows whose additional
                            // element is a CuttingElement; other rows keep just the two
                            // identifiers.
                            if(elInfo.AdditionalElement is CuttingElement)
                            {
                                var pair = (elInfo.AdditionalData as ElementPair);
                                var intersectionElement = elInfo.AdditionalElement as CuttingElement;
                                if(intersectionElement != null && pair != null)
                                {
                                    FillGeneralOpeningsData(doc, row, pair);                                    
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Добавить на таблицу результатов колонки с информацией, полученной из служебных таблиц и параметров в модели Revit
        /// </summary>
        /// <param name="dt">Таблица BID</param>
        /// <param name="doc">Документ Revit</param>
        public static void AddMainOpeningsData(DataTable dt, Document doc)
        {
            if(dt != null)
            {
                // This adds the reader columns plus the calculated elevation column, which
                // FillModifyOpeningData writes.
                AddModifyAdditionalColumns(dt);
                if(dt.Rows.Count > 0)
                {
                    foreach(System.Data.DataRow row in dt.Rows)
                    {
                        var elInfo = BidDataUtils.GetElementInfoFromDataGridRow(row);
                        if(elInfo != null)
                        {
                            row[GlobalConstantsBid.ColumnName_COPseudoUID] = Guid.NewGuid().ToString();
                            row[Constants.ColumnName_PairGuid] = (elInfo.AdditionalData as ElementPair)?.PairGuid ?? (object)DBNull.Value;
                            if(elInfo.AdditionalElement is CuttingElement)
                            {
                                var pair = elInfo.AdditionalData as ElementPair;
                                var intersectionElement = elInfo.AdditionalElement as CuttingElement;
                                if(intersectionElement != null && pair != null)
                                {
                                    // Order matters: pair data is written first, then overwritten
                                    // with the opening's own parameter values when the model
                                    // element is an opening, and the elevation is written last.
                                    FillGeneralOpeningsData(doc, row, pair);

                                    if (ElementPair.IsOpening(pair.oElement))
                                    {
                                        RefillModifyOpeningsDataByOpening(row, pair);
                                    }
                                    // This runs for openings too, so the elevation read from the
                                    // pair's elevation parameter overwrites the one written by the
                                    // refill step.
                                    FillModifyOpeningData(doc, row, pair);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Заполнить строку данных общими данными отверстия из пары элементов.
        /// </summary>
        /// <param name="doc">Документ Revit.</param>
        /// <param name="r">Строка данных.</param>
        /// <param name="pair">Data Tag для ElementPair</param>
        public static void FillGeneralOpeningsData(Document doc, DataRow r, ElementPair pair)
        {
            r["globalCaptionOpeningShape"] = pair.CurrentElementForm.GetDescription();
            // Cut offsets are stored in internal API units and shown as text in the document's
            // display units.
            r["globalCaptionCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(pair.CutOffset, doc); ;
            // Round openings get no top or bottom cut offsets, so those cells stay as they were.
            if(pair.CurrentElementForm != OpeningShape.Round)
            {
                r["globalCaptionAdditionalTopCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(pair.AdditionalTopCutOffset, doc);
                r["globalCaptionAdditionalBottomCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(pair.AdditionalBottomCutOffset, doc);
            }
            r["globalCaptionMarking"] = pair.MarkingValue;
            r["globalElevationCalculationType"] = pair.ElevationSystem.GetDescription();
            r["globalElevationCalculationPosition"] = pair.ElevationPosition.GetDescription();
        }

        /// <summary>
        /// Заполнить строку данных отметкой элемента и параметрами пересекающего элемента
        /// </summary>
        /// <param name="doc">Документ Revit.</param>
        /// <param name="r">Строка данных для Element.</param>
        /// <param name="pair">Data Tag для ElementPair</param>
        public static void FillModifyOpeningData(Document doc, DataRow r, ElementPair pair)
        {
            if(pair.oElement != null && pair.ElevationParameter != null)
            {
                // The elevation is written only when the element has the named parameter;
                // otherwise the cell keeps its previous value.
                var parameter = pair.oElement.GetParameter(pair.ElevationParameter);
                if(parameter != null)
                {
                    r["globalCalculatedElevation"] = MyUnit.ConvertFromApiToVisibleStringValue(parameter.GetParameterValueAsDoubleNotNullable(), doc);
                }
            }            
            // Parameter export data is written only when the cutting element has no model element
            // behind it.
            if(pair.CuttingElement.oElement == null)
            {
                r[GlobalConstantsBid.BidBrowserField_ParameterInfoList] = pair.CuttingElement.ExportParameters;
            }
        }

        /// <summary>
        /// Перезаполнить строку данных значениями параметров отверстия
        /// </summary>
        /// <param name="r">Строка данных.</param>
        /// <param name="pair">Data Tag для ElementPair</param>
        public static void RefillModifyOpeningsDataByOpening(DataRow r, ElementPair pair)
        {
            if(pair.oElement != null)
            {
                // Units are converted with the element's own document, because no document is
                // passed to this method.
                var doc = pair.oElement.Document;

                // Определяем и заполняем отметки
                if(pair.ElevationParameter != null)
                {
                    var parameter = pair.oElement.GetParameter(pair.ElevationParameter);
                    if(parameter != null)
                    {
                        r["globalCalculatedElevation"] = MyUnit.ConvertFromApiToVisibleStringValue(parameter.GetParameterValueAsDoubleNotNullable(), doc);
                    }
                }

                // Определяем и заполняем форму отверстия
                if(pair.ShapeParameter != null)
                {
                    var parameter = pair.oElement.GetParameter(pair.ShapeParameter);
                    if(parameter != null)
                    {
                        // The shape shown here is the parameter's string value, not the enum
                        // description used by FillGeneralOpeningsData.
                        r["globalCaptionOpeningShape"] = parameter.GetParameterValueString(false);
                    }
                }

                // Определяем и заполняем смещение сечения
                var parameterAssociated = pair.oElement.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_CutOffset);
                // Parameters with a non-double storage type are skipped, so a text-valued
                // parameter of the same name never overwrites the offset.
                if(parameterAssociated != null && parameterAssociated.StorageType == StorageType.Double)
                {
                    r["globalCaptionCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(parameterAssociated.GetParameterValueAsDoubleNotNullable(), doc);
                }

                // Определяем дополнительный вырез отверстия
                if(pair.CurrentElementForm != OpeningShape.Round)
                {
                    // Определяем и заполняем дополнительный вырез вверху отверстия
                    parameterAssociated = pair.oElement.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_Additional_Top_Cut_Offset);
                    if(parameterAssociated != null && parameterAssociated.StorageType == StorageType.Double)
                    {
                        r["globalCaptionAdditionalTopCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(parameterAssociated.GetParameterValueAsDoubleNotNullable(), doc);
                    }

                    // Определяем и заполняем дополнительный вырез внизу отверстия
                    parameterAssociated = pair.oElement.GetMultiLanguageParameter(GlobalParametersOpenings.ParameterName_Additional_Bottom_Cut_Offset);
                    if(parameterAssociated != null && parameterAssociated.StorageType == StorageType.Double)
                    {
                        r["globalCaptionAdditionalBottomCutOffset"] = MyUnit.ConvertFromApiToVisibleStringValue(parameterAssociated.GetParameterValueAsDoubleNotNullable(), doc);
                    }
                }

                // Определяем и заполняем маркировку отверстия
                if (pair.MarkingParameter != null)
                {
                    var parameter = pair.oElement.GetParameter(pair.MarkingParameter);
                    if (parameter != null)
                    {
                        r["globalCaptionMarking"] = parameter.GetParameterValueString(false); ;
                    }
                }
            }
        }

        /// <summary>
        /// Добавить дополнительные колонки (для поиска по Guid'ам) в таблицу результатов поиска пересечений BID (DataTable)
        /// </summary>
        /// <param name="dt"> Таблица результатов </param>
        private static void AddGuidsAdditionalColumns(System.Data.DataTable dt)
        {
            // Missing columns are added as strings; an existing column is left as it is, whatever
            // its type.
            if(!dt.Columns.Contains(GlobalConstantsBid.ColumnName_COPseudoUID))
            {
                dt.Columns.Add(GlobalConstantsBid.ColumnName_COPseudoUID, typeof(string));
            }
            if(!dt.Columns.Contains(Constants.ColumnName_PairGuid))
            {
                dt.Columns.Add(Constants.ColumnName_PairGuid, typeof(string));
            }
        }

        /// <summary>
        /// Добавить дополнительные колонки (для кэшируемых параметров) в таблицу результатов поиска пересечений BID (DataTable)
        /// </summary>
        /// <param name="dt"> Таблица результатов </param>
        private static void AddReaderAdditionalColumns(System.Data.DataTable dt)
        {
            // The identifier columns are always added first, so every table that gets reader
            // columns also has them.
            AddGuidsAdditionalColumns(dt);
            if(!dt.Columns.Contains("globalCaptionOpeningShape"))
            {
                dt.Columns.Add("globalCaptionOpeningShape", typeof(string));
            }
            if(!dt.Columns.Contains("globalCaptionCutOffset"))
            {
                dt.Columns.Add("globalCaptionCutOffset", typeof(string));
            }
            if(!dt.Columns.Contains("globalCaptionAdditionalTopCutOffset"))
            {
                dt.Columns.Add("globalCaptionAdditionalTopCutOffset", typeof(string));
            }
            if(!dt.Columns.Contains("globalCaptionAdditionalBottomCutOffset"))
            {
                dt.Columns.Add("globalCaptionAdditionalBottomCutOffset", typeof(string));
            }
            if (!dt.Columns.Contains("globalCaptionMarking"))
            {
                dt.Columns.Add("globalCaptionMarking", typeof(string));
            }
            if(!dt.Columns.Contains("globalElevationCalculationType"))
            {
                dt.Columns.Add("globalElevationCalculationType", typeof(string));
            }
            if(!dt.Columns.Contains("globalElevationCalculationPosition"))
            {
                dt.Columns.Add("globalElevationCalculationPosition", typeof(string));
            }
        }

        /// <summary>
        /// Добавить дополнительные колонки (для кэшируемых параметров) в таблицу результатов поиска пересечений BID (DataTable).
        /// </summary>
        /// <param name="dt"> Таблица результатов </param>
        private static void AddModifyAdditionalColumns(System.Data.DataTable dt)
        {
            AddReaderAdditionalColumns(dt);
            if(!dt.Columns.Contains("globalCalculatedElevation"))
            {
                dt.Columns.Add("globalCalculatedElevation", typeof(string));
            }
        }

        /// <summary>
        /// Получить список уникальных кодов пар пересечения из таблицы (только DataTable)
        /// </summary>
        /// <param name="dt"> Таблица, для строк которой необходимо найти уникальные коды пар </param>
        /// <returns>Список уникальных GUID коды пересечения</returns>
        public static List<string> GetDistinctPairGuids(DataTable dt)
        {
            var list = new List<string>();
            try
            {
                // Without the pair column the result is empty rather than an exception.
                if(dt != null && dt.Columns.Contains(Constants.ColumnName_PairGuid))
                {
                    // Null and whitespace values are dropped, and duplicates are removed by exact
                    // string comparison, so identifiers differing only in case stay separate.
                    list = dt.AsEnumerable()
                             .Where(r => !(r[Constants.ColumnName_PairGuid] is DBNull) && !string.IsNullOrWhiteSpace(r[Constants.ColumnName_PairGuid].ToString()))
                             .Select(r => r[Constants.ColumnName_PairGuid].ToString())
                             .Distinct()
                             .ToList();
                }
            }
            catch
            {
            }
            return list;
        }

        /// <summary>
        /// Получить список уникальных кодов пар пересечения из источника данных таблицы (только для DataGridView)
        /// </summary>
        /// <param name="dgv"> Таблица (в виде DGV), для которой необходимо найти уникальные коды пар </param>
        /// <returns>Список уникальных GUID коды пересечения</returns>
        public static List<string> GetDistinctPairGuids(DataGridView dgv)
        {
            var list = new List<string>();
            try
            {
                // A DataView source is used as is; otherwise the source is taken as a DataTable.
                // Any other source makes the cast yield null and throws, so the method returns an
                // empty list.
                var dv = dgv.DataSource as DataView;
                if(dv == null)
                {
                    dv = (dgv.DataSource as DataTable).DefaultView;
                }
                if(dv != null && dv.Table != null && dv.Table.Columns.Contains(Constants.ColumnName_PairGuid))
                {
                    // This reads the whole underlying table, not just the rows the view shows
                    // after filtering.
                    list = dv.Table.AsEnumerable()
                             .Where(r => !(r[Constants.ColumnName_PairGuid] is DBNull) && !string.IsNullOrWhiteSpace(r[Constants.ColumnName_PairGuid].ToString()))
                             .Select(r => r[Constants.ColumnName_PairGuid].ToString())
                             .Distinct()
                             .ToList();
                }
            }
            catch
            {
            }
            return list;
        }

        /// <summary>
        /// Получить список уникальных кодов пар пересечения для выбранных строк (только для DataGridView)
        /// </summary>
        /// <param name="dgvRows"> Выбранные строки (в виде DGV) для которых необходимо найти уникальные коды пар </param>
        /// <returns>Список уникальных GUID коды пересечения</returns>
        public static List<string> GetDistinctPairGuids(List<DataGridViewRow> dgvRows)
        {
            var list = new List<string>();
            try
            {
                if(!dgvRows.IsNullOrEmpty())
                {
                    // A row without the pair column, or with a null cell value, throws; the
                    // exception is swallowed, so the whole result becomes empty, not only that
                    // row.
                    list = dgvRows
                        .Where(r => !(r.Cells[Constants.ColumnName_PairGuid].Value is DBNull) 
                                        && !string.IsNullOrWhiteSpace(r.Cells[Constants.ColumnName_PairGuid].Value.ToString()))
                        .Select(r => r.Cells[Constants.ColumnName_PairGuid].Value.ToString())
                        .Distinct()
                        .ToList();
                }
            }
            catch
            {

            }
            return list;
        }

        /// <summary>
        /// Получить строку с другим экземпляром (интерференцию)
        /// </summary>
        /// <param name="rows">Выбранные строки</param>
        /// <param name="interferenceElementType">тип искомых элементов</param>
        /// <returns>Первая строка с элементом искомого типа или null</returns>
        public static System.Data.DataRow GetInterferenceElementRow(List<System.Data.DataRow> rows, Type interferenceElementType)
        {
            try
            {
                if(!rows.IsNullOrEmpty())
                {     
                    foreach(var row in rows)
                    {
                        var info = row.GetElementInfoFromDataGridRow();
                        // The type must match exactly, so subclasses of the requested type do not
                        // match. The first matching row wins.
                        if(info != null && info.AdditionalElement != null && info.AdditionalElement.GetType() == interferenceElementType)
                        {
                            return row;
                        }
                    }
                }
            }
            catch
            {

            }
            return null;
        }

        /// <summary>
        /// Получить строку с другим экземпляром (интерференцию) для DataGridViewRow (вместо DataRow)
        /// </summary>
        /// <param name="rows">Выбранные строки</param>
        /// <param name="interferenceElementType">тип искомых элементов</param>
        /// <returns>Первая строка с элементом искомого типа или null</returns>
        public static DataGridViewRow GetInterferenceElementRow(List<DataGridViewRow> rows, Type interferenceElementType)
        {
            try
            {
                if(!rows.IsNullOrEmpty())
                {
                    foreach(var row in rows)
                    {
                        var info = row.GetElementInfoFromDataGridRow();
                        if(info != null && info.AdditionalElement != null && info.AdditionalElement.GetType() == interferenceElementType)
                        {
                            return row;
                        }
                    }
                }
            }
            catch
            {

            }
            return null;
        }

        /// <summary>
        /// Оставить в списке только параметры, предопределенные для окна Reader
        /// </summary>
        /// <param name="parameters"> входной лист параметров </param>
        public static void FilterOutParameterForReadForm(List<ParameterInfo> parameters)
        {
            try
            {
                if(!parameters.IsNullOrEmpty())
                {
                    // This changes the caller's list in place: it keeps only parameters whose
                    // built-in parameter is in the predefined reader set.
                    parameters.RemoveAll(x => !Constants.ReadElementsPredefinedParameters.Any(p => p == x.BuiltinParam));
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Извлечь из строк таблицы кешированные данные
        /// </summary>
        /// <param name="dgvRows"> Строки таблицы</param>
        /// <returns> Список кэшируемых данных</returns>
        public static List<ElementPair> ExtractElementPairs(List<DataGridViewRow> dgvRows)
        {
            var list = new List<ElementPair>();
            try
            {
                // A row whose tag is not an ElementPair makes Cast throw, and the swallowed
                // exception leaves the whole result empty.
                if(!dgvRows.IsNullOrEmptyIList())
                {
                    // The element info is looked up again for each check and each projection.
                    list = dgvRows
                        .Where(x => x.GetElementInfoFromDataGridRow(null, false) != null && x.GetElementInfoFromDataGridRow(null, false).AdditionalData != null)
                        .Select(x => x.GetElementInfoFromDataGridRow(null, false).AdditionalData)
                        .Cast<ElementPair>()
                        .ToList();                       
                }
            }
            catch
            {
            }
            return list;
        }
    }
}
