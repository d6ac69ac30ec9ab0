using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using TelveTor.ElementUtils;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Replaces elements (doors, windows, skylights, curtain walls) by instances of the family type chosen
    /// in a CategoryBrowserForm, optionally keeping their old width and height.
    /// </summary>
    public class CategoryBrowserController
    {
        /// <summary>Name of a type made to keep old dimensions: {0} the chosen type's name, {1} width and {2} height in millimetres.</summary>
        public string TypeNamePattern = "{0} {1}x{2}";

        private UIApplication _uiApp;
        private List<int> _elementIds = new List<int>();
        private Form _owner;
        private bool _keepOldDimensions;

        public void Initialize(UIApplication uiApp, ElementId categoryId, List<int> elementIds, Form owner)
        {
            _uiApp = uiApp;
            _elementIds = elementIds ?? new List<int>();
            _owner = owner;
        }

        public void cbKeepOldDimensionsCheckedChanged(bool keepOldDimensions)
        {
            _keepOldDimensions = keepOldDimensions;
        }

        public void replaceWithWindowCall(ElementId typeId)
        {
            Replace(typeId);
        }

        public void replaceWithSkylightCall(ElementId typeId)
        {
            Replace(typeId);
        }

        public void replaceWithDoorCall(ElementId typeId)
        {
            Replace(typeId);
        }

        public void replaceCurtainWallWithWindowCall(ElementId typeId)
        {
            Replace(typeId);
        }

        /// <summary>
        /// Gives each element the chosen type: a family instance of the type's category changes type; any
        /// other element (a curtain wall, an instance of another category) is replaced by a new instance
        /// in its host wall at its place. Runs in a transaction of its own when none is open.
        /// </summary>
        private void Replace(ElementId typeId)
        {
            Document document = _uiApp.ActiveUIDocument.Document;
            FamilySymbol symbol = document.GetElement(typeId) as FamilySymbol;
            if (symbol == null) return;
            Transaction transaction = null;
            if (!document.IsModifiable)
            {
                transaction = new Transaction(document, "Replace elements");
                transaction.Start();
            }
            try
            {
                foreach (int id in _elementIds)
                {
                    Element element = CollectorUtils.GetElement(document, id);
                    if (element != null) ReplaceElement(element, symbol);
                }
                if (transaction != null) transaction.Commit();
            }
            catch (Exception exception)
            {
                if (transaction != null && !transaction.HasEnded()) transaction.RollBack();
                MessageBox.Show(_owner, exception.Message, symbol.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void ReplaceElement(Element element, FamilySymbol symbol)
        {
            double width, height;
            bool hasSize = GetSize(element, out width, out height);
            FamilySymbol target = _keepOldDimensions && hasSize ? GetTypeWithSize(symbol, width, height) : symbol;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null && element.Category != null && target.Category != null && element.Category.Id == target.Category.Id)
            {
                instance.ChangeTypeId(target.Id);
                return;
            }
            Wall host = GetHostWall(element);
            XYZ point = GetInsertionPoint(element);
            Level level = LevelUtils.Level(element) ?? LevelUtils.Level(host);
            if (host == null || point == null || level == null) return;
            FamilyInstance created = element.Document.Create.NewFamilyInstance(point, target, host, level, StructuralType.NonStructural);
            if (instance != null)
            {
                if (instance.FacingFlipped != created.FacingFlipped) created.flipFacing();
                if (instance.HandFlipped != created.HandFlipped) created.flipHand();
            }
            element.Document.Delete(element.Id);
        }

        /// <summary>The element's width and height: a curtain wall's length and height, else the opening size of the instance or its type.</summary>
        private static bool GetSize(Element element, out double width, out double height)
        {
            width = height = 0;
            Wall wall = element as Wall;
            if (wall != null)
            {
                Curve curve = wall.GetLocationCurveCurve();
                width = curve == null ? 0 : curve.Length;
                height = ParameterUtils.GetParameterValueAsDoubleNotNullable(wall, BuiltInParameter.WALL_USER_HEIGHT_PARAM);
            }
            else
            {
                width = GetDimension(element, BuiltInParameter.GENERIC_WIDTH);
                height = GetDimension(element, BuiltInParameter.GENERIC_HEIGHT);
            }
            return width > 0 && height > 0;
        }

        private static double GetDimension(Element element, params BuiltInParameter[] ids)
        {
            Element type = ElementInfoUtils.GetObjectTypeAsElement(element);
            foreach (BuiltInParameter id in ids)
                foreach (Element source in new[] { element, type })
                {
                    Parameter parameter = ParameterUtils.GetParameter(source, id);
                    if (parameter != null && parameter.StorageType == StorageType.Double && parameter.AsDouble() > 0) return parameter.AsDouble();
                }
            return 0;
        }

        /// <summary>A type of the symbol's family with the size: the symbol itself, another type of that size, or a new copy named by TypeNamePattern.</summary>
        private FamilySymbol GetTypeWithSize(FamilySymbol symbol, double width, double height)
        {
            List<FamilySymbol> types = symbol.Family.GetFamilySymbolIds().Select(id => symbol.Document.GetElement(id)).OfType<FamilySymbol>().ToList();
            types.Insert(0, symbol);
            foreach (FamilySymbol type in types)
            {
                double typeWidth, typeHeight;
                if (GetSize(type, out typeWidth, out typeHeight) && Math.Abs(typeWidth - width) < 1e-6 && Math.Abs(typeHeight - height) < 1e-6) return type;
            }
            string name = string.Format(CultureInfo.InvariantCulture, TypeNamePattern, symbol.Name,
                Math.Round(UnitUtils.ConvertFromInternalUnits(width, DisplayUnitType.DUT_MILLIMETERS)),
                Math.Round(UnitUtils.ConvertFromInternalUnits(height, DisplayUnitType.DUT_MILLIMETERS)));
            FamilySymbol named = types.FirstOrDefault(t => t.Name == name);
            FamilySymbol copy = named ?? (FamilySymbol)symbol.Duplicate(name);
            SetDimension(copy, width, BuiltInParameter.GENERIC_WIDTH);
            SetDimension(copy, height, BuiltInParameter.GENERIC_HEIGHT);
            return copy;
        }

        private static void SetDimension(Element type, double value, params BuiltInParameter[] ids)
        {
            foreach (BuiltInParameter id in ids)
            {
                Parameter parameter = ParameterUtils.GetParameter(type, id);
                if (parameter != null && !parameter.IsReadOnly && ParameterUtils.SetParameterValue(parameter, value)) return;
            }
        }

        /// <summary>An instance's host wall; for a curtain wall the wall it is embedded in (a wall whose line runs over its own).</summary>
        private static Wall GetHostWall(Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null) return instance.Host as Wall;
            Wall wall = element as Wall;
            Curve curve = wall == null ? null : wall.GetLocationCurveCurve();
            if (curve == null) return null;
            XYZ middle = curve.Evaluate(0.5, true);
            foreach (Wall candidate in new FilteredElementCollector(element.Document).OfClass(typeof(Wall)).Cast<Wall>())
            {
                if (candidate.Id == wall.Id) continue;
                Curve candidateCurve = candidate.GetLocationCurveCurve();
                if (candidateCurve == null) continue;
                XYZ projected = ProjectOnCurve(candidateCurve, middle);
                if (projected != null && new XYZ(projected.X - middle.X, projected.Y - middle.Y, 0).GetLength() < candidate.Width) return candidate;
            }
            return null;
        }

        private static XYZ ProjectOnCurve(Curve curve, XYZ point)
        {
            IntersectionResult result = curve.Project(point);
            return result == null ? null : result.XYZPoint;
        }

        /// <summary>An instance's location point; for a curtain wall the middle of its base line.</summary>
        private static XYZ GetInsertionPoint(Element element)
        {
            XYZ point = element.GetLocationPointPoint();
            if (point != null) return point;
            Curve curve = element.GetLocationCurveCurve();
            return curve == null ? null : curve.Evaluate(0.5, true);
        }
    }
}
