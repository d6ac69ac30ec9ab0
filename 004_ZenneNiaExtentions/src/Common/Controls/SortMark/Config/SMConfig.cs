using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums;
using ZenneNia.Extentions.Utilities;
using Localization = Tallenex.Mui.Localization;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Config
{
    /// <summary>
    /// A sort-mark setup for one category, kept as an XML file: the elements are ordered by the sort
    /// parameters' values and numbered; the mark is the prefix, the mark parameters' values, the number
    /// (padded to Digits, counted per mark text from StartNumber) and the suffix. With SubNumbering,
    /// elements whose sort values are all equal share their number and are told apart by a sub-number
    /// ("1.1", "1.2"). Enums give integer parameters' values as marks.
    /// </summary>
    public class SMConfig
    {
        /// <summary>The hidden text parameter that keeps an element's sort-mark data.</summary>
        public static string ElementDataParameterName = "SortMark ElementData";

        public string ConfigurationName = "";
        public string ConfigurationGUID = Guid.NewGuid().ToString();
        public int CategoryId;
        public SMParameters SortParameters = new SMParameters();
        public SMParameters MarkParameters = new SMParameters();
        public string Prefix = "";
        public string Separator = "-";
        public string Suffix = "";
        public int StartNumber = 1;
        public int Digits = 1;
        public bool SubNumbering;
        public SMEnums Enums = new SMEnums();
        public SMPredefinedParameters PredefinedParameters = new SMPredefinedParameters();

        /// <summary>Whether the category allows sub-numbering and value marks (structural framing and columns).</summary>
        [XmlIgnore]
        public bool EnableSubNumbering;
        [XmlIgnore]
        public bool EnableEnums;

        /// <summary>The sorting lines picked while the marks are made; null until then.</summary>
        [XmlIgnore]
        public List<SortCurvesData> SortCurves;

        private UIApplication _uiApp;
        private bool _sortByLines;

        public SMConfig()
        {
        }

        public SMConfig(Category category, string parameterName)
        {
            CategoryId = category.Id.IntegerValue;
            PredefinedParameters.ParameterSortMark.InternalName = parameterName;
            PredefinedParameters.ParameterSortMark.DisplayName = parameterName;
        }

        /// <summary>The session the setup picks its sorting lines in.</summary>
        public void SetData(UIApplication uiApp)
        {
            _uiApp = uiApp;
        }

        public void SetSortByLines(bool sortByLines)
        {
            _sortByLines = sortByLines;
        }

        /// <summary>The predefined values offered for every category.</summary>
        public SMParameters GetBuildInParameters()
        {
            SMParameters result = new SMParameters();
            foreach (SMParameter parameter in PredefinedParameters.Offered())
            {
                parameter.Exists = true;
                result.Add(parameter);
            }
            return result;
        }

        /// <summary>
        /// Sorting by lines is offered only when it is switched on; the setup keeps only sort and mark
        /// parameters that are offered (as the offered objects, which know their names).
        /// </summary>
        public void FixAndRemoveNonAvailableParams(SMParameters parameters)
        {
            if (!_sortByLines)
                parameters.Remove(PredefinedParameters.ParameterByModelLines);
            SortParameters = Offered(SortParameters, parameters);
            MarkParameters = Offered(MarkParameters, parameters);
        }

        private static SMParameters Offered(SMParameters chosen, SMParameters parameters)
        {
            SMParameters result = new SMParameters();
            foreach (SMParameter parameter in chosen)
            {
                int index = parameters.IndexOf(parameter);
                if (index >= 0)
                    result.AddIfNotContains(parameters[index]);
            }
            return result;
        }

        /// <summary>Integer parameters whose values the setup names with marks.</summary>
        public bool IsConfigurableParameter(SMParameter parameter)
        {
            return Enums[parameter.ID()] != null;
        }

        public string GetConfigurationFileName()
        {
            return GetConfigurationFileName(ConfigurationName);
        }

        public string GetConfigurationFileName(string configurationName)
        {
            return configurationName + ".xml";
        }

        public void Save(string fullPath)
        {
            ApplicationData.SerializeXmlWithPath(this, fullPath);
        }

        /// <summary>
        /// Lets the user pick model lines one after another (until the pick is cancelled); each element
        /// goes to the nearest picked line and is marked by the line's order and its place along it.
        /// </summary>
        public void PickSortCurves(List<Element> elements)
        {
            SortCurves = new List<SortCurvesData>();
            if (_uiApp == null)
                return;

            Document document = _uiApp.ActiveUIDocument.Document;
            SMModelCurvesFilter filter = new SMModelCurvesFilter(new[] { BuiltInCategory.OST_Lines }, this);
            while (true)
            {
                Reference picked;
                try
                {
                    picked = _uiApp.ActiveUIDocument.Selection.PickObject(ObjectType.Element, filter, Localization.GetString("SortMark_PickSortingLine", "Pick the sorting lines in order"));
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    break;
                }
                ModelCurve curve = document.GetElement(picked.ElementId) as ModelCurve;
                if (curve != null && GetPickSortCurvesDataItem(curve) == null)
                    SortCurves.Add(new SortCurvesData { Curve = curve, Elements = new List<ElementData>() });
            }
            if (SortCurves.Count == 0)
                return;

            var placed = new List<Tuple<SortCurvesData, double, Element>>();
            foreach (Element element in elements)
            {
                XYZ point = LocationPoint(element);
                if (point == null)
                    continue;
                SortCurvesData nearest = SortCurves.OrderBy(s => s.Curve.GeometryCurve.Distance(point)).First();
                placed.Add(Tuple.Create(nearest, nearest.Curve.GeometryCurve.Project(point).Parameter, element));
            }
            for (int i = 0; i < SortCurves.Count; i++)
            {
                int position = 0;
                foreach (var item in placed.Where(p => p.Item1 == SortCurves[i]).OrderBy(p => p.Item2))
                {
                    position++;
                    SortCurves[i].Elements.Add(new ElementData
                    {
                        Element = item.Item3,
                        ElementUID = item.Item3.UniqueId,
                        SMmark = (i + 1).ToString("D3") + "." + position.ToString("D5")
                    });
                }
            }
        }

        public SortCurvesData GetPickSortCurvesDataItem(Element curve)
        {
            return SortCurves == null ? null : SortCurves.FirstOrDefault(s => s.Curve.Id == curve.Id);
        }

        /// <summary>The element's sorting-line mark; null when it is on none.</summary>
        public string GetPickSortCurvesDataMark(Element element)
        {
            if (SortCurves == null)
                return null;
            ElementData data = SortCurves.SelectMany(s => s.Elements).FirstOrDefault(d => d.ElementUID == element.UniqueId);
            return data == null ? null : data.SMmark;
        }

        private static XYZ LocationPoint(Element element)
        {
            if (element.Location is LocationPoint)
                return ((LocationPoint)element.Location).Point;
            if (element.Location is LocationCurve)
                return ((LocationCurve)element.Location).Curve.Evaluate(0.5, true);
            return null;
        }
    }

    /// <summary>
    /// The sort-mark parameter and the predefined values (positions, sorting lines, levels, the
    /// element's unique id, its room).
    /// </summary>
    public class SMPredefinedParameters
    {
        public SMParameter ParameterSortMark = new SMParameter(SMParameter.ParameterType.Parameter, SMParameter.ParameterSource.Instance, "", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterPositionX = Predefined("PositionX", "X", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterPositionMinusX = Predefined("PositionMinusX", "-X", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterPositionY = Predefined("PositionY", "Y", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterPositionMinusY = Predefined("PositionMinusY", "-Y", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterPositionZ = Predefined("PositionZ", "Z", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterPositionMinusZ = Predefined("PositionMinusZ", "-Z", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterByModelLines = Predefined("ByModelLines", "By model lines", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterHostLevel = Predefined("HostLevel", "Host level", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterLevelName = Predefined("LevelName", "Level name", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterLevelNumber = Predefined("LevelNumber", "Level number", SMParameter.ParameterStorageType.Integer);
        public SMParameter ParameterLevelElevation = Predefined("LevelElevation", "Level elevation", SMParameter.ParameterStorageType.Double);
        public SMParameter ParameterElementUniqueId = Predefined("ElementUniqueId", "Unique id", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterRoomNumber = Predefined("RoomNumber", "Room number", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterRoomName = Predefined("RoomName", "Room name", SMParameter.ParameterStorageType.String);
        public SMParameter ParameterRoomId = Predefined("RoomId", "Room id", SMParameter.ParameterStorageType.String);

        private static SMParameter Predefined(string name, string caption, SMParameter.ParameterStorageType storageType)
        {
            SMParameter parameter = new SMParameter(SMParameter.ParameterType.Predefined, SMParameter.ParameterSource.Instance, name, storageType);
            parameter.DisplayName = Localization.GetString("SortMark_Parameter" + name, caption);
            return parameter;
        }

        /// <summary>The values offered for every element (the room ones are offered with the elements).</summary>
        internal IEnumerable<SMParameter> Offered()
        {
            return new[] { ParameterPositionX, ParameterPositionMinusX, ParameterPositionY, ParameterPositionMinusY, ParameterPositionZ, ParameterPositionMinusZ,
                ParameterByModelLines, ParameterHostLevel, ParameterLevelName, ParameterLevelNumber, ParameterLevelElevation, ParameterElementUniqueId };
        }
    }
}
