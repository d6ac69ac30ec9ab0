/*
 * Extends the radiator-to-window table with a serialized rule parameter set per row, used to
 * offset radiators from the room boundary and to tell which power parameter applies to a room.
 * Init loads the second schema, handles tables lacking the newer columns, removes rows whose
 * elements are gone and builds _extendetData, an in-memory copy of the main table with parsed and
 * derived columns. CorrectRadiatorsPositions rebuilds that copy, moves each radiator as the base
 * does plus the rule's Offset, and records each row's room. GetPower_ParameterName reads those
 * room entries, so rooms are only found after such a position pass.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Calculate.Heating
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;

    using TelveTor.ElementExtentions;

    using TelveTor.DebugUtilities;
    using TelveTor.ElementUtils;

    using ZenneNia.Extentions.Utilities;

    using Autodesk.Revit.DB.Structure;

    using ZenneNia.Extentions.Common.Persistence;

    using TelveTor.Geometry;
    using TelveTor.Utilities.SerializationUtils;
    using Serializer = TelveTor.Utilities.SerializationUtils.Serializer;

    using ZenneNia.Extentions.Common.Serializations.RuleParameters;
    using ZenneNia.UnitUtilities;

    public class InsertedRadiatorDataPersistence2 : InsertedRadiatorDataPersistence
    {
        /// <summary>
        /// Changes to its rows do not reach the main table, since DataTable.Copy makes an
        /// independent table.
        /// </summary>
        private DataTable _extendetData;

        /// <summary>
        /// The RuleParameterSet column is persisted; the others exist only in _extendetData, and
        /// PowerParameter, SEExtension and MinimalWidth are also the keys read from the rule set.
        /// </summary>
        protected static string _rss_FieldName = "RuleParameterSet";
        protected static string _rss_Object_FieldName = "RuleParameterSet_Object";
        protected static string PowerParameter_FieldName = "PowerParameter";
        protected static string SpatialElementNumber_FieldName = "SpatialElementNumber";
        protected static string SpatialElement_FieldName = "SpatialElement";
        protected static string SEExtension_FieldName = "SEExtension";
        protected static string MinimalWidth_FieldName = "MinimalWidth";

        /// <summary>
        /// Link information is assigned before InitData so that ClearData, which resolves windows
        /// through it, sees it.
        /// </summary>
        public static new InsertedRadiatorDataPersistence2 Init(Document document, List<DocumentInfo> linkedDocumentInformationData, bool initNewOnFailure)
        {
            try
            {
                InsertedRadiatorDataPersistence2 result = new InsertedRadiatorDataPersistence2();

                result.LinkedDocumentInformationData = linkedDocumentInformationData;

                result.InitData(document, RadiatorParameters.InsertedRadiatorData2_SchemaName,
                    new Guid(RadiatorParameters.InsertedRadiatorData2_GUID),
                    RadiatorParameters.InsertedRadiatorData2_FieldName,
                    RadiatorParameters.InsertedRadiatorData2_Documentation);

                // A table lacking LinkedElement gets it and the rule set column; _extendetData is
                // then left unbuilt until CorrectRadiatorsPositions runs.
                if (result._dataTable.Columns.Contains(InsertedRadiatorDataPersistence._linkedElement_FieldName) == false)
                {
                    result._dataTable.Columns.Add(InsertedRadiatorDataPersistence._linkedElement_FieldName);

                    if (result._dataTable.Columns.Contains(_rss_FieldName) == false)
                    {
                        result._dataTable.Columns.Add(_rss_FieldName);
                    }
                    else
                    {
                        // A rule set column without LinkedElement is not accepted: the table is
                        // dropped, Serialize(true) is called, and the caller receives an empty
                        // instance or null instead of this one.
                        result._dataTable = null;
                        result.Serialize(true);

                        if (initNewOnFailure)
                        {
                            return new InsertedRadiatorDataPersistence2();
                        }
                        return null;
                    }
                }
                else
                {
                    // Rows with vanished radiators or windows are removed before the copy is
                    // built, so the copy starts without them.
                    ClearData(result);
                    result.InitExtendetData();
                }

                return result;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Init(Document document, List<LinkedDocInfo> linkedDocumentInformationData, bool initNewOnFailure)  ", ex);
            }

            if (initNewOnFailure)
            {
                return new InsertedRadiatorDataPersistence2();
            }
            return null;
        }

        /// <summary>
        /// The copy holds parsed objects and derived numbers that must not be serialized; it is
        /// rebuilt before positions are corrected, so rows added since load are included.
        /// </summary>
        private bool InitExtendetData()
        {
            try
            {
                // Copying from the main table on each call gives fresh columns, so the Columns.Add
                // calls below never meet a duplicate name.
                _extendetData = _dataSet.Tables[Main_TableName].Copy();

                _extendetData.Columns.Add(_rss_Object_FieldName, typeof(RuleParameterSet));
                _extendetData.Columns.Add(PowerParameter_FieldName);
                _extendetData.Columns.Add(SpatialElementNumber_FieldName);
                _extendetData.Columns.Add(SpatialElement_FieldName, typeof(SpatialElement));
                _extendetData.Columns.Add(SEExtension_FieldName, typeof(double));
                _extendetData.Columns.Add(MinimalWidth_FieldName, typeof(double));

                foreach (DataRow dr in _extendetData.Rows)
                {
                    try
                    {
                        // Any failure within a row skips the rest of that row, leaving its
                        // remaining new columns DBNull.
                        RuleParameterSet rps = Serializer.DeserializeXml(dr[_rss_FieldName].ToString(), typeof(RuleParameterSet)) as RuleParameterSet;
                        dr[_rss_Object_FieldName] = rps;

                        dr[PowerParameter_FieldName] = rps.GetValueString(PowerParameter_FieldName);
                        var tmpSEExtention_MM = rps.GetValueDouble(SEExtension_FieldName,
                            // default value
                            0.0);
                        // The extension is converted to internal length units, doubled and
                        // negated; e.g. a converted 0.1 is stored as -0.2.
                        dr[SEExtension_FieldName] = MyUnit.CovertToAPI(tmpSEExtention_MM, _document, UnitType.UT_Length) * 2 * -1; // z každé strany

                        var tmpMinimalWidth_CM = rps.GetValueDouble(MinimalWidth_FieldName,
                            // default value
                            1.5);
                        // Minimal width defaults to 1.5 and is stored as read, without unit
                        // conversion.
                        dr[MinimalWidth_FieldName] = tmpMinimalWidth_CM;
                    }
                    catch
                    {
                    }
                }

                // Returns true even if some rows could not be parsed.
                return true;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return false;
        }

        /// <summary>
        /// The base adds a row only for a radiator not yet recorded, so the rule set text goes only
        /// into a new row and an existing row keeps its previous rule set.
        /// </summary>
        public override void AddInsertedRadiatorData(ref DataRow dataRow, Element radiator, Element window, bool serialize = false, string ruleParametersSet_Serialized = null)
        {
            base.AddInsertedRadiatorData(ref dataRow, radiator, window, serialize, ruleParametersSet_Serialized);
            if (ruleParametersSet_Serialized != null && dataRow != null)
            {
                dataRow[_rss_FieldName] = ruleParametersSet_Serialized;
            }
        }

        /// <summary>
        /// A freshly rebuilt _extendetData lets the per-row override store room data in columns the
        /// main table lacks.
        /// </summary>
        public override void CorrectRadiatorsPositions()
        {
            try
            {
                List<string> deletedUids = new List<string>();
                InitExtendetData();
                DataTable dt = _extendetData;

                foreach (DataRow dr in dt.Rows)
                {
                    CorrectRadiatorsPositions(dr, ref deletedUids);
                }

                if (deletedUids.Count > 0)
                {
                    RefreshSerialization(deletedUids);
                }

                DocumentRefreshUtils.RegenerateDocument(_document);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        /// <summary>
        /// Same flow as the base version, with the room recorded on the row and the target shifted
        /// by the rule set's Offset.
        /// </summary>
        public override void CorrectRadiatorsPositions(DataRow dr, ref List<string> deletedUids)
        {
            try
            {
                Element radiator;
                Instance instance;
                Element window;
                GetData(dr, out radiator, out instance, out window);

                if (window == null || radiator == null)
                {
                    if (radiator == null)
                    {
                        deletedUids.Add(dr[Code_FieldName].ToString());
                    }
                    else
                    {
                        DeleteElement(radiator, ref deletedUids);
                    }
                    return;
                }

                XYZ checkPoint = null;
                XYZ lpRadiator = null;
                SpatialElement spatialElement;
                XYZ wallOrientation;
                GetInsertedRadiatorData(window, radiator, ref checkPoint, ref lpRadiator, out spatialElement, out wallOrientation);

                // The room is stored before the size-lock check, so locked radiators still count
                // for GetPower_ParameterName; a null spatialElement throws here and the row is
                // skipped after logging.
                dr[SpatialElement_FieldName] = spatialElement;
                dr[SpatialElementNumber_FieldName] = spatialElement.Number;

                // A row whose rule set failed to parse has no object here, so the next call throws
                // and that radiator is not moved.
                RuleParameterSet rps = dr[_rss_Object_FieldName] as RuleParameterSet;

                var tmpOffset_MM = rps.GetValueDouble("Offset",
                // default value
                0.0);

                // Offsets within 0.001 count as none. Example: checkPoint (10, 5, 1), vector (0,
                // 1, 0) and a converted offset 0.1 give (10, 5.1, 1).
                if (Math.Abs(tmpOffset_MM) > 0.001)
                {
                    double tmpOffset = MyUnit.CovertToAPI(tmpOffset_MM, _document, UnitType.UT_Length);

                    XYZ vectOffset = SpatialElementUtils.GetVector2SpaceElement(spatialElement, checkPoint, wallOrientation);
                    checkPoint = checkPoint + vectOffset * tmpOffset;
                }


                if (lpRadiator != null)
                {
                    if (ParameterUtils.GetParameterValueAsBooleanNotNullable(radiator, RadiatorParameters.SizeLock_ParameterName))
                    {
                        return;
                    }
                    double delta = checkPoint.DistanceTo(lpRadiator);
                    if (delta > 0.001)
                    {
                        XYZ vect = checkPoint - lpRadiator;
                        TransformationUtils.MoveElement(radiator, vect, true);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        /// <summary>
        /// Returns the power parameter name used by radiators in the given room, and passes back
        /// that room's SEExtension and MinimalWidth through the ref arguments.
        /// </summary>
        public string GetPower_ParameterName(string roomNumber, ref double seExtention, ref double minimalWidth)
        {
            try
            {
                // The room number goes through SqlEncode before being placed inside the quoted
                // filter expression.
                DataView dw = new DataView(_extendetData, SpatialElementNumber_FieldName + "='" + DataSetUtilities.SqlEncode(roomNumber) + "'", "", DataViewRowState.CurrentRows);

                // Distinct (room, power name) pairs decide the result: several rows naming one
                // parameter give a single pair and an answer; different names or no rows give null
                // and leave the ref values untouched.
                DataTable t = dw.ToTable(true, SpatialElementNumber_FieldName, PowerParameter_FieldName);
                if (t.Rows.Count == 1)
                {
                    try
                    {
                        // Values come from the first matching row; a DBNull there makes the cast
                        // throw, which is ignored and keeps the caller's value.
                        seExtention = (double)dw[0][SEExtension_FieldName];
                    }
                    catch { }

                    try
                    {
                        minimalWidth = (double)dw[0][MinimalWidth_FieldName];
                    }
                    catch { }

                    return t.Rows[0][PowerParameter_FieldName].ToString();
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return null;
        }
    }
}
