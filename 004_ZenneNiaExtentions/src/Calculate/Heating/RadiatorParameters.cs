using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Calculate.Heating
{
    /// <summary>
    /// Radiators under windows. A room's "Design Heating Load" is shared by its windows in proportion
    /// to their widths; for each window a type of the radiator family is chosen whose power, by its
    /// temperature correction factor, covers the share (and, when asked, that is wide enough for the
    /// window). A placed radiator's water flow follows from its power and temperature difference, and
    /// its pressure drops from its resistance coefficient and its valve's Kv. Values are in Revit's
    /// internal units. The radiators placed are recorded with their windows in the project
    /// information (InsertedRadiatorDataPersistence).
    /// </summary>
    public class RadiatorParameters
    {
        public const string InsertedRadiatorData1_SchemaName = "ZenneNiaInsertedRadiatorData";
        public const string InsertedRadiatorData1_GUID = "0f5c6e4a-3d71-4a0b-9e8c-5b2d7f1a6c31";
        public const string InsertedRadiatorData1_FieldName = "InsertedRadiatorData";
        public const string InsertedRadiatorData1_Documentation = "Radiators placed under windows, with their windows.";
        public const string InsertedRadiatorData2_SchemaName = "ZenneNiaInsertedRadiatorData2";
        public const string InsertedRadiatorData2_GUID = "0f5c6e4a-3d71-4a0b-9e8c-5b2d7f1a6c32";
        public const string InsertedRadiatorData2_FieldName = "InsertedRadiatorData2";
        public const string InsertedRadiatorData2_Documentation = "Radiators placed under windows, with their windows and the rule parameters they were placed by.";

        /// <summary>The radiator type's power.</summary>
        public const string Power_ParameterName_Default = "Power";
        /// <summary>The power a room needs.</summary>
        public const string RoomPower_ParameterName = "Design Heating Load";
        /// <summary>Real to nominal power of a radiator type at the project's water temperatures.</summary>
        public const string FactorTC_ParameterName = "Factor TC";
        public const string Flow_ParameterName = "Flow";
        public const string PressureDropR_ParameterName = "Pressure Drop Radiator";
        public const string PressureDropV_ParameterName = "Pressure Drop Valve";
        /// <summary>A radiator whose size and place the user fixed.</summary>
        public const string SizeLock_ParameterName = "Size Lock";
        public const string TemperatureDifference_ParameterName = "Temperature Difference";
        /// <summary>Pressure drop of the radiator in Pa per (l/s)².</summary>
        public const string PressureDropCoefficient_ParameterName = "Pressure Drop Coefficient";
        /// <summary>The valve's Kv in m³/h at 1 bar.</summary>
        public const string ValveKv_ParameterName = "Kv";

        private const double WattsPerInternalPower = 1 / 10.763910416709722;
        private const double CubicFeetPerCubicMetre = 35.314666721488592;
        private const double InternalPressurePerPascal = 0.3048;
        private const double WaterDensity = 1000;
        private const double WaterHeatCapacity = 4186;
        private const double DefaultTemperatureDifference = 20;

        private readonly Document _document;
        private readonly Element _radiator;
        private readonly bool _typeParameters;

        public string Power_ParameterName = Power_ParameterName_Default;
        /// <summary>Only the power is sized; flow and pressure drops are not written.</summary>
        public bool JustPower;
        /// <summary>The least radiator width, as a part of the window's width (0: any width).</summary>
        public double MinimalRadiatorWidthPercent;
        /// <summary>Added to the least width (negative where the radiator reaches past the window).</summary>
        public double MinimalRadiatorWidthPercent_Delta;
        public List<DocumentInfo> LinkedDocumentInformationData;
        public InsertedRadiatorDataPersistence InsertedRadiatorDataPersistenceData;

        /// <summary>One radiator to place or resize under a window.</summary>
        public class InserRadiatorData
        {
            public Element RelatedElement;
            public Element FamilySymbol;
            /// <summary>The radiator already recorded under the window, else empty.</summary>
            public string FoundRadiatorUid;
            /// <summary>The window's share of its room's heating load.</summary>
            public double RecalculatedPower;
            public double FactorTC = 1;
        }

        public RadiatorParameters()
        {
        }

        public RadiatorParameters(Document document)
        {
            _document = document;
        }

        /// <summary>A placed radiator; with typeParameters its values are read from its type where the instance has none.</summary>
        public RadiatorParameters(Element radiator, bool typeParameters)
        {
            _radiator = radiator ?? throw new ArgumentNullException(nameof(radiator));
            _document = radiator.Document;
            _typeParameters = typeParameters;
        }

        /// <summary>Adds the window once.</summary>
        public static void AddWindow(ref List<Element> windows, FamilyInstance window)
        {
            if (window != null && !windows.Any(w => w.UniqueId == window.UniqueId))
                windows.Add(window);
        }

        /// <summary>A radiator family type carries the radiator power parameter.</summary>
        public bool IsRadiator(FamilySymbol symbol, Element window)
        {
            return symbol != null && symbol.get_Parameter(Power_ParameterName_Default) != null;
        }

        public void AddInsertedRadiatorData(Element radiator, Element window, string ruleParametersSet_Serialized)
        {
            InsertedRadiatorDataPersistenceData.AddInsertedRadiatorData(radiator, window, false, ruleParametersSet_Serialized);
        }

        /// <summary>
        /// A radiator for each window. With chooseType the family's type is picked that covers the
        /// window's share of the load, the narrowest one enough for the window's least width (with
        /// nearWindowWidth the one nearest the window's width); without it the given type is kept.
        /// </summary>
        public List<InserRadiatorData> GetData(FamilySymbol symbol, List<Element> windows, bool chooseType, bool nearWindowWidth)
        {
            var result = new List<InserRadiatorData>();
            var rooms = windows.ToDictionary(w => w.UniqueId, w => ElementInfoCS.GetSpatialElement(new ElementInfoCS(w, (List<Document>)null, true, LinkedDocumentInformationData), false));
            List<FamilySymbol> types = chooseType && symbol.Family != null
                ? symbol.Family.GetFamilySymbolIds().Select(id => symbol.Document.GetElement(id)).OfType<FamilySymbol>().ToList()
                : new List<FamilySymbol> { symbol };
            foreach (Element window in windows)
            {
                SpatialElement room = rooms[window.UniqueId];
                double windowWidth = WindowWidth(window);
                double roomWidths = windows.Where(w => SameRoom(rooms[w.UniqueId], room)).Sum(w => WindowWidth(w));
                double load = room == null ? 0 : Value(room, RoomPower_ParameterName);
                var data = new InserRadiatorData
                {
                    RelatedElement = window,
                    FamilySymbol = symbol,
                    FoundRadiatorUid = FindRadiator(window),
                    RecalculatedPower = roomWidths > 0 ? load * windowWidth / roomWidths : load / Math.Max(1, windows.Count(w => SameRoom(rooms[w.UniqueId], room)))
                };
                FamilySymbol chosen = chooseType ? ChooseType(types, data.RecalculatedPower, windowWidth, nearWindowWidth) : symbol;
                if (chosen != null)
                {
                    data.FamilySymbol = chosen;
                    data.FactorTC = Factor(chosen);
                }
                result.Add(data);
            }
            return result;
        }

        /// <summary>The water flow (internal units) that carries the power at the radiator's temperature difference.</summary>
        public double GetFlow(double power)
        {
            double deltaT = RadiatorValue(TemperatureDifference_ParameterName, DefaultTemperatureDifference);
            double cubicMetresPerSecond = power * WattsPerInternalPower / (WaterDensity * WaterHeatCapacity * deltaT);
            return cubicMetresPerSecond * CubicFeetPerCubicMetre;
        }

        /// <summary>The radiator's pressure drop at the flow: its coefficient by the flow (l/s) squared.</summary>
        public double GetPressureDropR(double flow)
        {
            double litresPerSecond = flow / CubicFeetPerCubicMetre * 1000;
            double coefficient = RadiatorValue(PressureDropCoefficient_ParameterName, double.NaN);
            if (double.IsNaN(coefficient)) throw new InvalidOperationException("The radiator has no pressure drop coefficient.");
            return coefficient * litresPerSecond * litresPerSecond * InternalPressurePerPascal;
        }

        /// <summary>The valve's pressure drop at the flow: (Q / Kv)² bar with Q in m³/h.</summary>
        public double GetPressureDropV(double flow)
        {
            double cubicMetresPerHour = flow / CubicFeetPerCubicMetre * 3600;
            double kv = RadiatorValue(ValveKv_ParameterName, double.NaN);
            if (double.IsNaN(kv) || kv <= 0) throw new InvalidOperationException("The radiator's valve has no Kv.");
            double bar = Math.Pow(cubicMetresPerHour / kv, 2);
            return bar * 100000 * InternalPressurePerPascal;
        }

        private FamilySymbol ChooseType(List<FamilySymbol> types, double power, double windowWidth, bool nearWindowWidth)
        {
            double leastWidth = windowWidth * MinimalRadiatorWidthPercent + MinimalRadiatorWidthPercent_Delta;
            List<FamilySymbol> wide = types.Where(t => MinimalRadiatorWidthPercent <= 0 || Width(t) >= leastWidth - 1e-9).ToList();
            List<FamilySymbol> enough = wide.Where(t => Value(t, Power_ParameterName) * Factor(t) >= power - 1e-9).ToList();
            if (enough.Count == 0)
                return wide.OrderByDescending(t => Value(t, Power_ParameterName) * Factor(t)).FirstOrDefault();
            return nearWindowWidth
                ? enough.OrderBy(t => Math.Abs(Width(t) - windowWidth)).ThenBy(t => Value(t, Power_ParameterName)).First()
                : enough.OrderBy(t => Width(t)).ThenBy(t => Value(t, Power_ParameterName)).First();
        }

        private string FindRadiator(Element window)
        {
            DataTable records = InsertedRadiatorDataPersistenceData == null ? null : InsertedRadiatorDataPersistenceData.GetDataTableMain();
            if (records == null) return null;
            foreach (DataRow row in records.Rows)
            {
                InsertedRadiatorDataPersistenceData.GetData(row, out Element radiator, out Instance instance, out Element recordedWindow);
                if (radiator != null && recordedWindow != null && recordedWindow.UniqueId == window.UniqueId)
                    return radiator.UniqueId;
            }
            return null;
        }

        private static bool SameRoom(SpatialElement a, SpatialElement b)
        {
            return a == null ? b == null : b != null && a.Id == b.Id;
        }

        private static double WindowWidth(Element window)
        {
            return ParameterUtils.GetParameterValueAsDoubleNotNullable(ParameterUtils.GetParameter_InstanceOrType(window, BuiltInParameter.FAMILY_WIDTH_PARAM));
        }

        private static double Width(FamilySymbol type)
        {
            return ParameterUtils.GetParameterValueAsDoubleNotNullable(type.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM));
        }

        private static double Factor(FamilySymbol type)
        {
            Parameter factor = type.get_Parameter(FactorTC_ParameterName);
            return factor == null || factor.AsDouble() <= 0 ? 1 : factor.AsDouble();
        }

        private static double Value(Element element, string name)
        {
            Parameter parameter = element.get_Parameter(name);
            return parameter == null ? 0 : parameter.AsDouble();
        }

        private double RadiatorValue(string name, double missing)
        {
            Parameter parameter = _radiator == null ? null : _radiator.get_Parameter(name);
            if (parameter == null && _typeParameters && _radiator != null)
            {
                Element type = _document.GetElement(_radiator.GetTypeId());
                parameter = type == null ? null : type.get_Parameter(name);
            }
            return parameter == null ? missing : parameter.AsDouble();
        }
    }
}
