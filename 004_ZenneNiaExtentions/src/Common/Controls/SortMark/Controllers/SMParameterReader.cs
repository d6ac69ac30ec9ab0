/*
 * Reads the value that a SortMark parameter stands for on one element, as a plain object or DBNull
 * suited to a data table cell. GetParameterValueAsDBValue wraps the private GetParameterValue.
 * That method first resolves the element named by the parameter's Source, then branches on its
 * Type. Configurable parameters map a stored integer to a configured mark, and ordinary and
 * built-in parameters are read by storage type. Predefined entries compute location, level, room,
 * unique-id or model-line values. The element list given to the constructor is used only when sort
 * curves must be picked.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Mechanical;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums;
using ZenneNia.UnitUtilities;
using TelveTor.Geometry;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
    /// <summary>
    /// Keeps the full element set being processed, so that curve picking sees all of the elements
    /// and not just the one being read.
    /// </summary>
    public class SMParameterReader
    {
        private List<Element> _elements;

        public SMParameterReader(List<Element> elements)
        {
            _elements = elements;
        }

        /// <summary>
        /// Maps a null result to DBNull.Value, the form that
        /// SMParameterWriter.SetParameterValueFromDBValue treats as an empty value.
        /// </summary>
        public object GetParameterValueAsDBValue(Element element, SMParameter param, SMConfig config, List<Document> linkedDocuments)
        {
            object pValue = GetParameterValue(element, param, config, linkedDocuments);

            if (pValue != null)
            {
                return pValue;
            }
            return DBNull.Value;
        }

        /// <summary>
        /// Returns null whenever the source element, the parameter or a supported conversion is
        /// missing. Most lookup failures in the predefined branch are caught and also end as null.
        /// </summary>
        private object GetParameterValue(Element element, SMParameter param, SMConfig config, List<Document> linkedDocuments)
        {
            // Uses the same source resolution as the analyzer's probe: the instance, its type
            // element, the family of a FamilyInstance's symbol, the host, the host's type, or the
            // space.
            Element el = null;
            switch (param.Source)
            {
                case SMParameter.ParameterSource.Instance:
                    el = element;
                    break;
                case SMParameter.ParameterSource.Type:
                    el = element.GetObjectTypeAsElement();
                    break;
                case SMParameter.ParameterSource.Family:
                    if (element is FamilyInstance)
                    {
                        var instance = element as FamilyInstance;
                        if (instance.Symbol != null)
                        {
                            el = instance.Symbol.Family;
                        }
                    }
                    break;
                case SMParameter.ParameterSource.Host:
                    ElementInfoCS eHost1 = ElementInfoCS.GetHostData(element);
                    el = eHost1.HostElement;
                    break;
                case SMParameter.ParameterSource.HostType:
                    ElementInfoCS eHost2 = ElementInfoCS.GetHostData(element);
                    if (eHost2.HostElement != null)
                    {
                        el = eHost2.HostElement.GetObjectTypeAsElement();
                    }
                    break;
                case SMParameter.ParameterSource.Space:
                    ElementInfoCS e = new ElementInfoCS(element);
                    el = e.Space;
                    break;
                default:
                    break;
            }

            if (el == null) return null;

            switch (param.Type)
            {
                case SMParameter.ParameterType.Parameter:
                case SMParameter.ParameterType.BuiltInParameter:
                    #region Configurable parameter
                    // A configurable parameter stores an integer that indexes the mark list
                    // configured under its ID(). For example, a stored value of 2 returns
                    // config.Enums[param.ID()].Marks[2].
                    if (config.IsConfigurableParameter(param))
                    {
                        Parameter p = null;
                        switch (param.Type)
                        {
                            case SMParameter.ParameterType.Parameter:
                                p = el.GetParameter(param.InternalName);
                                break;
                            case SMParameter.ParameterType.BuiltInParameter:
                                BuiltInParameter bip = (BuiltInParameter)Enum.Parse(typeof(BuiltInParameter), param.InternalName);
                                p = el.GetParameter(bip);
                                break;
                        }
                        if (p == null) return null;
                        int value = 0;
                        // Only integer storage can select a mark, so any other configured storage
                        // returns null.
                        switch (param.StorageType)
                        {
                            case SMParameter.ParameterStorageType.Integer:
                                value = p.AsInteger();
                                break;
                            default:
                                return null;
                        }
                        SMEnum enumConf = config.Enums[param.ID()];
                        return enumConf.Marks[Convert.ToInt32(value)];
                    #endregion
                    #region Regular parameter
                    }
                    else
                    {
                        Parameter p = null;
                        switch (param.Type)
                        {
                            case SMParameter.ParameterType.Parameter:
                                p = el.GetParameter(param.InternalName);
                                break;
                            case SMParameter.ParameterType.BuiltInParameter:
                                BuiltInParameter bip = (BuiltInParameter)Enum.Parse(typeof(BuiltInParameter), param.InternalName);
                                p = el.GetParameter(bip);
                                break;
                        }
                        if (p == null) return null;
                        // The branch follows the configured StorageType. The analyzer marks an
                        // entry existing only when that type matches the parameter's own storage.
                        switch (param.StorageType)
                        {
                            case SMParameter.ParameterStorageType.Integer:
                                {
                                    return p.AsInteger();
                                }
                            case SMParameter.ParameterStorageType.Double:
                                {
                                    // Converts from API internal units using the parameter's
                                    // display unit, then rounds to 2 decimals with .NET's default
                                    // rule, which sends exact midpoints to the even digit. For
                                    // example, a converted 2.346 gives 2.35.
                                    double v = Math.Round(MyUnit.CovertFromAPI(p.DisplayUnitType, p.AsDouble()), 2);
                                    return v;
                                }
                            case SMParameter.ParameterStorageType.String:
                                {
                                    return p.AsString();
                                }
                            case SMParameter.ParameterStorageType.ElementId:
                                {
                                    // DisplayType decides the form of an element id. Integer gives
                                    // the raw id number, String gives the referenced element's
                                    // Name or "" when no element is found, and Double gives null.
                                    switch (param.DisplayType)
                                    {
                                        case SMParameter.ParameterStorageType.Integer:
                                            return p.AsElementId().IntegerValue;
                                        case SMParameter.ParameterStorageType.Double:
                                            break;
                                        case SMParameter.ParameterStorageType.String:
                                            {
                                                Element el2 = CollectorUtils.GetElement(element.Document, p.AsElementId());
                                                if (el2 != null) return el2.Name;
                                                return "";
                                            }
                                        default:
                                            break;
                                    }
                                    break;
                                }
                            default:
                                break;

                        }
                        // Leaves the switch, so an unsupported storage or display type ends at the
                        // final return null.
                        break;
                    }
                    #endregion
                case SMParameter.ParameterType.Predefined:
                    {
                        #region Predefined parameters
                        // Predefined entries are computed, never read as enums, so a predefined
                        // entry that the config treats as configurable yields null.
                        if (config.IsConfigurableParameter(param)) return null;

                        if (param == config.PredefinedParameters.ParameterPositionMinusZ ||
                             param == config.PredefinedParameters.ParameterPositionX ||
                             param == config.PredefinedParameters.ParameterPositionMinusX ||
                             param == config.PredefinedParameters.ParameterPositionY ||
                             param == config.PredefinedParameters.ParameterPositionMinusY ||
                             param == config.PredefinedParameters.ParameterPositionZ
                             )
                        {

                            // Uses the point of a point location, or the curve's end point at
                            // index 0 for a curve-based element. Any other location gives null.
                            XYZ pt = GetElementLocationPoint(element);
                            if (pt == null) return null;

                            if (param == config.PredefinedParameters.ParameterPositionX)
                            {
                                // Coordinates stay in the API's internal units and are rounded to
                                // 5 decimals, so X = 12.3456789 returns 12.34568. The minus
                                // variants negate first, so an ascending sort runs the opposite
                                // way along that axis.
                                return Math.Round(pt.X, 5);
                            }
                            if (param == config.PredefinedParameters.ParameterPositionMinusX)
                            {
                                return Math.Round(-pt.X, 5);
                            }
                            if (param == config.PredefinedParameters.ParameterPositionY)
                            {
                                return Math.Round(pt.Y, 5);
                            }
                            if (param == config.PredefinedParameters.ParameterPositionMinusY)
                            {
                                return Math.Round(-pt.Y, 5);
                            }
                            if (param == config.PredefinedParameters.ParameterPositionZ)
                            {
                                return Math.Round(pt.Z, 5);
                            }
                            if (param == config.PredefinedParameters.ParameterPositionMinusZ)
                            {
                                return Math.Round(-pt.Z, 5);
                            }                           
                        }

                        if (param == config.PredefinedParameters.ParameterByModelLines)
                        {
                            // config.PickSortCurves receives the reader's whole element list and
                            // is called only while config.SortCurves is null. The mark for this
                            // element then comes from config.GetPickSortCurvesDataMark.
                            List<SortCurvesData> sc = config.SortCurves;
                            if (sc == null) config.PickSortCurves(_elements);
                            return config.GetPickSortCurvesDataMark(element);
                        }
                        // Returns the level of the host element. An element without a host falls
                        // through the remaining checks and ends as null.
                        if (param == config.PredefinedParameters.ParameterHostLevel)
                        {
                            Element hostElement = ElementInfoCS.GetHostElement(element);
                            if (hostElement != null)
                            {
                                ElementInfoCS e = new ElementInfoCS(hostElement);
                                return e.Level;
                            }
                        }
                        if (param == config.PredefinedParameters.ParameterLevelName)
                        {
                            // Exceptions from the level lookup are swallowed, and the method then
                            // returns null.
                            try
                            {
                                return LevelUtils.GetLevelName(element);
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        // Derives a number from the level name by scanning from the end for the
                        // last run of digits and minus signs. "Level 02" gives 2 and "L-1 Floor"
                        // gives -1. "B2-3" collects "2-3", which fails to parse and returns null,
                        // and a name with no digits also returns null.
                        if (param == config.PredefinedParameters.ParameterLevelNumber)
                        {
                            try
                            {
                                String s = LevelUtils.GetLevelName(element);
                                if (s != null)
                                {
                                    String v = "";
                                    Boolean hasFoundSomething = false;
                                    for (int i = s.Length - 1; i >= 0; i--)
                                    {
                                        char c = s[i];
                                        if (Char.IsNumber(c) | c == '-')
                                        {
                                            v = c + v;
                                            hasFoundSomething = true;
                                        }
                                        else
                                        {
                                            // Characters after the last digit are skipped, and the
                                            // first non-digit before that run ends the scan.
                                            if (hasFoundSomething) break;
                                        }
                                    }
                                    int value = 0;
                                    if (int.TryParse(v, out value)) return value;
                                    return null;
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        if (param == config.PredefinedParameters.ParameterElementUniqueId)
                        {
                            try
                            {
                                return element.UniqueId;
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        if (param == config.PredefinedParameters.ParameterLevelElevation)
                        {
                            try
                            {
                                Level level = LevelUtils.GetLevel(element);
                                // The elevation goes through MyUnit.CovertFromAPI with the level's
                                // document and UT_Length, then is rounded to 2 decimals.
                                if (level != null) return Math.Round(MyUnit.CovertFromAPI(level.Document, UnitType.UT_Length, level.Elevation), 2);
                            }
                            catch (Exception ex)
                            {
                            }
                        }

                        if (param == config.PredefinedParameters.ParameterRoomName |
                            param == config.PredefinedParameters.ParameterRoomNumber |
                            param == config.PredefinedParameters.ParameterRoomId
                            )
                        {
                            try
                            {
                                // A space comes from the element itself if it is a Space, or from
                                // a FamilyInstance's Space property, whose exceptions are
                                // swallowed. For an Area with a point location, it is the space at
                                // that point, in the area's phase when it has one.
                                Space space = null;
                                if (element is Space)
                                {
                                    space = element as Space;
                                }
                                if (element is FamilyInstance)
                                {
                                    FamilyInstance elmInst = element as FamilyInstance;
                                    try
                                    {
                                        if (elmInst.Space != null)
                                        {
                                            space = elmInst.Space;
                                        }                                        
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                }
                                if (element is Autodesk.Revit.DB.Area && element.Location is LocationPoint)
                                {
                                    Phase phase = element.GetPhase();
                                    if (phase != null)
                                    {
                                        space = element.Document.GetSpaceAtPoint((element.Location as LocationPoint).Point, phase);
                                    }
                                    else
                                    {
                                        space = element.Document.GetSpaceAtPoint((element.Location as LocationPoint).Point);
                                    }
                                }

                                // The room lookup, which also searches the linked documents, takes
                                // priority. A space is consulted only when that lookup returns
                                // null.
                                Room room = ElementInfoCS.GetRoom(element, linkedDocuments);
                                if (room == null && space != null)
                                {
                                    if (space.Room != null)
                                    {
                                        room = space.Room;
                                    }
                                    else
                                    {
                                        // A space without a room answers number and name from its
                                        // own parameters, read by raw built-in ids. A room id
                                        // cannot be answered this way and ends as null.
                                        if (param == config.PredefinedParameters.ParameterRoomNumber)
                                        {
                                            Parameter roomNumber = space.GetParameter((BuiltInParameter)(-1114328));
                                            if (roomNumber != null)
                                            {
                                                return roomNumber.AsString();
                                            }
                                        }
                                        if (param == config.PredefinedParameters.ParameterRoomName)
                                        {
                                            Parameter roomName = space.GetParameter((BuiltInParameter)(-1114327));
                                            if (roomName != null)
                                            {
                                                return roomName.AsString();

                                            }
                                        }
                                    }
                                }
                                if (room != null)
                                {
                                    if (param == config.PredefinedParameters.ParameterRoomId)
                                    {
                                        // The room id is returned as a string such as "4521",
                                        // unlike the integer returned for element-id parameters
                                        // shown as Integer.
                                        return room.Id.IntegerValue.ToString();
                                    }
                                    if (param == config.PredefinedParameters.ParameterRoomNumber)
                                    {
                                        Parameter roomNumber = room.GetParameter(BuiltInParameter.ROOM_NUMBER);
                                        if (roomNumber != null)
                                        {
                                            return roomNumber.AsString();
                                        }
                                    }
                                    if (param == config.PredefinedParameters.ParameterRoomName)
                                    {
                                        Parameter roomName = room.GetParameter(BuiltInParameter.ROOM_NAME);
                                        if (roomName != null)
                                        {
                                            return roomName.AsString();
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }

                        // Leads to the final return null for any predefined entry that none of the
                        // checks answered.
                        break;
                        #endregion
                    }
                default:
                    break;
            }
            return null;
        }

        /// <summary>
        /// Returns null for an element without a location, or with a location that is neither a
        /// point nor a curve.
        /// </summary>
        private static XYZ GetElementLocationPoint(Element element)
        {
            XYZ pt = null;
            if (element.Location != null)
            {
                if (element.Location is LocationPoint)
                {
                    LocationPoint location = (LocationPoint)element.Location;
                    pt = location.Point;
                }
                else if (element.Location is LocationCurve)
                {
                    LocationCurve location = (LocationCurve)element.Location;
                    Curve curve = location.Curve;
                    pt = CurveUtils.GetEndPoint(curve, 0);
                }
            }
            return pt;
        }
    }
}
