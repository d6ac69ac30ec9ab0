using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.GeometryUtils;
using TelveTor.ElementUtils.StorageClasses;
using TelveTor.Geometry;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using ZenneNia.Extentions.MEP.Common;
using ZenneNia.Extentions.Utilities;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    /// <summary>
    /// What the insert rules share (the VB ElementInserRules, which runs the rules of the insert
    /// dialog, derives from it): the related elements the rules place elements for, the placement
    /// corrections, the rules that place at points, ceilings, intersections and connections, and
    /// the copying of values from the element an inserted one is attached to.
    /// </summary>
    public class ElementInserRules
    {
        private const string SlopeParameterName = "Slope";
        private const double Tolerance = 0.001;

        protected UIApplication _uiApp;
        /// <summary>The related elements' rows; column "ElementObject" holds the element.</summary>
        protected DataTable _relatedElements1;
        /// <summary>Set once values of related elements were copied onto inserted ones.</summary>
        protected bool _relatedElementsParametersChanged;
        /// <summary>The insert dialog is modeless: one transaction holds the run, no sub-transactions.</summary>
        public bool Modless;

        protected IEnumerable<Element> RelatedElements
        {
            get
            {
                if (_relatedElements1 == null)
                    yield break;
                foreach (DataRow row in _relatedElements1.Rows)
                {
                    Element element = row["ElementObject"] as Element;
                    if (element != null)
                        yield return element;
                }
            }
        }

        protected void ShowMessage(string messageCode)
        {
            MessageBoxUtilities.ShowMessage(messageCode, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Copies onto the inserted element the values of connectsTo's parameters of the group, to
        /// the inserted element's writable parameters of the same name and storage.
        /// </summary>
        public static void CopyParametersFromConnectsToInsertedElement(Element connectsTo, FamilyInstance inserted, BuiltInParameterGroup group)
        {
            if (connectsTo == null || inserted == null)
                return;
            foreach (Parameter source in connectsTo.Parameters)
            {
                if (source.Definition == null || source.Definition.ParameterGroup != group || !source.HasValue)
                    continue;
                Parameter target = inserted.GetParameter(source.Definition.Name);
                if (target == null || target.IsReadOnly || target.StorageType != source.StorageType)
                    continue;
                switch (source.StorageType)
                {
                    case StorageType.Double: target.Set(source.AsDouble()); break;
                    case StorageType.Integer: target.Set(source.AsInteger()); break;
                    case StorageType.String: target.Set(source.AsString()); break;
                    case StorageType.ElementId:
                        if (connectsTo.Document == inserted.Document)
                            target.Set(source.AsElementId());
                        break;
                }
            }
        }

        /// <summary>Whether the curve's section is not round, so that its width and height axes come from its connectors.</summary>
        public static bool IfToGetWHFromConnectors(MEPCurve mepCurve)
        {
            ConnectorProfileType shape = HangersManager.GetShape(mepCurve);
            return shape == ConnectorProfileType.Rectangular || shape == ConnectorProfileType.Oval;
        }

        /// <summary>The section axes of an MEP curve; null for other elements.</summary>
        protected MepCurveWHVectors GetWHFromConnectors(Element element)
        {
            return MepCurveWidthHeightVectors.GetMepCurveWHVectors(element as MEPCurve);
        }

        /// <summary>The horizontal direction across the curve at the point (for a vertical curve, the model's X).</summary>
        protected XYZ GetLineVector(Curve curve, XYZ point)
        {
            XYZ tangent = GetTangent(curve, point);
            XYZ across = tangent.CrossProduct(XYZ.BasisZ);
            return across.GetLength() < 1e-9 ? XYZ.BasisX : across.Normalize();
        }

        /// <summary>The point moved across the element by offset along offsetVector.</summary>
        protected XYZ CorrectPoint(XYZ point, Element element, XYZ searchVector, double offset, XYZ offsetVector, bool top)
        {
            if (point == null || offsetVector == null || Math.Abs(offset) < 1e-9)
                return point;
            return point + offsetVector.Normalize() * offset;
        }

        /// <summary>
        /// Turns the inserted instance about its placement normal (faceBased) or the vertical
        /// through its location, so that its hand runs along the host's location line.
        /// </summary>
        protected void RotateFamilyInstance(Element host, FamilyInstance familyInstance, bool faceBased)
        {
            XYZ location = LocationUtils.GetLocationPointPoint(familyInstance);
            Curve curve = host == null ? null : host.GetLocationCurveCurveRecalculated();
            if (location == null || curve == null)
                return;
            XYZ axis = faceBased ? familyInstance.HandOrientation.CrossProduct(familyInstance.FacingOrientation).Normalize() : XYZ.BasisZ;
            XYZ along = GetTangent(curve, location);
            along = along - axis * along.DotProduct(axis);
            if (along.GetLength() < 1e-9)
                return;
            double angle = familyInstance.HandOrientation.AngleOnPlaneTo(along.Normalize(), axis);
            // Half turns leave the hand along the line too.
            if (angle > Math.PI + Tolerance)
                angle -= 2 * Math.PI;
            if (Math.Abs(angle) > Tolerance && Math.Abs(Math.Abs(angle) - Math.PI) > Tolerance)
                TransformationUtils.RotateElement(familyInstance, LineUtils.NewLineBound(location, location + axis), angle, true);
        }

        /// <summary>
        /// Flips the work plane of an instance hosted on the element when its placement normal
        /// points into the element, so that the instance stands outside it.
        /// </summary>
        protected void FlipFamilyInstanceWorkPlane(Element host, FamilyInstance familyInstance)
        {
            XYZ location = LocationUtils.GetLocationPointPoint(familyInstance);
            BoundingBoxXYZ box = host == null ? null : host.get_BoundingBox(null);
            if (location == null || box == null || !familyInstance.CanFlipWorkPlane)
                return;
            XYZ normal = familyInstance.HandOrientation.CrossProduct(familyInstance.FacingOrientation);
            if (familyInstance.IsWorkPlaneFlipped)
                normal = normal.Negate();
            if (normal.DotProduct((box.Min + box.Max) / 2 - location) > Tolerance)
                familyInstance.IsWorkPlaneFlipped = !familyInstance.IsWorkPlaneFlipped;
        }

        /// <summary>Gives the inserted instance's "Slope" parameter the slope of the host's line at its location.</summary>
        protected void CopySlopeFromHost(FamilyInstance familyInstance, Element host, Curve curve)
        {
            Parameter slope = familyInstance == null ? null : familyInstance.GetParameter(SlopeParameterName);
            curve = curve ?? (host == null ? null : host.GetLocationCurveCurveRecalculated());
            XYZ location = LocationUtils.GetLocationPointPoint(familyInstance);
            if (slope == null || slope.IsReadOnly || curve == null || location == null)
                return;
            XYZ tangent = GetTangent(curve, location);
            double horizontal = Math.Sqrt(tangent.X * tangent.X + tangent.Y * tangent.Y);
            slope.Set(Math.Atan2(Math.Abs(tangent.Z), horizontal));
        }

        /// <summary>Lets the inserted instance's voids cut the element it is attached to, when that element can be cut.</summary>
        protected void CutConnected(Element connectedTo, FamilyInstance familyInstance)
        {
            try
            {
                if (connectedTo != null && familyInstance != null && connectedTo.Document == familyInstance.Document
                    && InstanceVoidCutUtils.CanBeCutWithVoid(connectedTo)
                    && !InstanceVoidCutUtils.InstanceVoidCutExists(connectedTo, familyInstance))
                    InstanceVoidCutUtils.AddInstanceVoidCut(connectedTo.Document, connectedTo, familyInstance);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" CutConnected ", ex);
            }
        }

        /// <summary>
        /// Makes sure the line's points hold the computed start and end point where the option
        /// extends that end by a long extension, and lack them where it does not extend it.
        /// </summary>
        protected void CorrectEndPoints(List<XYZ> points, XYZ startPoint, XYZ endPoint, SEExtensionOption option)
        {
            if (points == null)
                return;
            bool startLong = option == SEExtensionOption.EXT_BOTH_BY_LONG_EXT || option == SEExtensionOption.EXT_START_BY_LONG_EXT;
            bool startNone = option == SEExtensionOption.OPT_NONE || option == SEExtensionOption.EXT_START_BY_SHORT_EXT;
            bool endLong = option == SEExtensionOption.EXT_BOTH_BY_LONG_EXT || option == SEExtensionOption.EXT_END_BY_LONG_EXT;
            bool endNone = option == SEExtensionOption.OPT_NONE || option == SEExtensionOption.EXT_END_BY_SHORT_EXT;
            CorrectEndPoint(points, startPoint, startLong, startNone);
            CorrectEndPoint(points, endPoint, endLong, endNone);
        }

        private static void CorrectEndPoint(List<XYZ> points, XYZ point, bool add, bool remove)
        {
            if (point == null)
                return;
            bool present = points.Any(p => p.IsAlmostEqualTo(point, Tolerance));
            if (add && !present)
                points.Add(point);
            if (remove)
                points.RemoveAll(p => p.IsAlmostEqualTo(point, Tolerance));
        }

        /// <summary>
        /// Spacing by distance from one extended end only: the layout starts at that end (a start
        /// extension lays out from the start, an end extension from the end).
        /// </summary>
        protected void CorrectJustification(Curve curve, ref Justification justification, SEExtensionOption option)
        {
            if (option == SEExtensionOption.EXT_START_BY_LONG_EXT || option == SEExtensionOption.EXT_START_BY_SHORT_EXT)
                justification = Justification.Start;
            else if (option == SEExtensionOption.EXT_END_BY_LONG_EXT || option == SEExtensionOption.EXT_END_BY_SHORT_EXT)
                justification = Justification.Finish;
        }

        /// <summary>
        /// Places the instance at the point projected onto the boundary line, offset into the room
        /// or space across the wall, at the room's level, facing as the related instance faces (the
        /// wall's orientation when that one faces up or down), at the elevation. Nothing is placed
        /// when neither side of the wall lies in the room.
        /// </summary>
        protected void InsetElementPoint2SpatialElement(UIApplication uiApp, FamilySymbol familySymbol, XYZ insertionPoint, FamilyInstance relatedFamilyInstance,
            Wall wall, SpatialElement room, Line line, double offset, double elevation, ref FamilyInstance familyInstance)
        {
            Document doc = uiApp.ActiveUIDocument.Document;
            XYZ projected = ProjectionUtils.GetPointProjected(line, insertionPoint);
            if (projected == null || wall == null || room == null)
                return;
            XYZ side = wall.Orientation.Normalize();
            XYZ point = projected + side * (offset + 0.1);
            if (!SpatialElementUtils.IsPointInSpatialElement(room, point, false))
            {
                side = side.Negate();
                point = projected + side * (offset + 0.1);
                if (!SpatialElementUtils.IsPointInSpatialElement(room, point, false))
                    return;
            }
            familyInstance = doc.Create.NewFamilyInstance(point, familySymbol, LevelUtils.Level(room), StructuralType.NonStructural);
            doc.Regenerate();

            XYZ facing = relatedFamilyInstance == null ? side : relatedFamilyInstance.FacingOrientation.Normalize();
            if (Math.Abs(facing.Z) > 1 - Tolerance)
                facing = wall.Orientation.Normalize();
            double angle = familyInstance.FacingOrientation.AngleOnPlaneTo(facing, XYZ.BasisZ);
            TransformationUtils.RotateElement(familyInstance, LineUtils.NewLineBound(point, point + XYZ.BasisZ), angle, true);
            ParameterUtils.SetParameterValue(familyInstance, BuiltInParameter.INSTANCE_ELEVATION_PARAM, elevation);
            doc.Regenerate();
        }

        /// <summary>
        /// Ceiling elements: above each related element's location (a room's or space's location
        /// point, an instance's point, a curve's middle), on the bottom of the lowest ceiling the
        /// vertical there meets; face-based families on that face, others hosted by the ceiling.
        /// </summary>
        protected void InsetElementsCeiling(UIApplication uiApp, FamilySymbol familySymbol, InsertedElementData elementSet, RulesConfigurationItem rule)
        {
            Document doc = uiApp.ActiveUIDocument.Document;
            foreach (Element related in RelatedElements)
            {
                try
                {
                    if (!DocumentUtils.IsActiveUIDocument(uiApp, related.Document))
                        continue;
                    XYZ point = GetInsertionPoint(related);
                    if (point == null)
                        continue;
                    Line up = LineUtils.NewLineBound(point, point + XYZ.BasisZ * 1000);
                    PointAndElement lowest = null;
                    foreach (Element ceiling in CollectorUtils.GetElementsOfCategory(doc, BuiltInCategory.OST_Ceilings))
                    {
                        List<PointAndElement> hits = null;
                        PointAndElement.FindIntersectionsMethod(up, ceiling, ref hits, true);
                        foreach (PointAndElement hit in hits)
                            if (lowest == null || hit.Point.Z < lowest.Point.Z)
                                lowest = hit;
                    }
                    if (lowest == null)
                        continue;
                    FamilyInstance inserted = HostUtils.GetFamilyHostingBehavior(familySymbol) == FamilyHostingBehavior.Face
                        ? doc.Create.NewFamilyInstance((Face)lowest.AdditionalData, lowest.Point, XYZ.BasisX, familySymbol)
                        : doc.Create.NewFamilyInstance(lowest.Point, familySymbol, lowest.Element, LevelUtils.Level(lowest.Element), StructuralType.NonStructural);
                    doc.Regenerate();
                    elementSet.AddItem(related, inserted);
                }
                catch (Exception ex)
                {
                    DebugUtils.WriteLine(" InsetElementsCeiling ", ex);
                }
            }
        }

        /// <summary>Places the group at each related element's location.</summary>
        protected void InsetElementsLocationPoint(UIApplication uiApp, GroupType groupType, InsertedElementData elementSet)
        {
            Document doc = uiApp.ActiveUIDocument.Document;
            foreach (Element related in RelatedElements)
            {
                XYZ point = DocumentUtils.IsActiveUIDocument(uiApp, related.Document) ? GetInsertionPoint(related) : null;
                if (point != null)
                    doc.Create.PlaceGroup(point, groupType);
            }
        }

        /// <summary>
        /// Places the family where each related element's location line passes through elements
        /// of the rule's "Connect2Category" (-1: every category of its "ConnectionType"): face-based
        /// families on the face passed, others at the point; each turned along the line and
        /// attached to the element passed.
        /// </summary>
        protected void InsetElementsFaceLocationCurveIntersection_new(UIApplication uiApp, FamilySymbol familySymbol, InsertedElementData elementSet, RuleParameterSet ruleParameterSet)
        {
            Document doc = uiApp.ActiveUIDocument.Document;
            string connectionType = ruleParameterSet.GetValueString(HangersManager.ConnectionType_RuleParameterName);
            List<int> categories = GetConnect2Categories(doc, ruleParameterSet, connectionType);
            bool faceBased = HostUtils.GetFamilyHostingBehavior(familySymbol) == FamilyHostingBehavior.Face;
            foreach (Element related in RelatedElements)
            {
                try
                {
                    Line line = related.GetLocationCurveCurveRecalculated() as Line;
                    if (line == null || !DocumentUtils.IsActiveUIDocument(uiApp, related.Document))
                        continue;
                    XYZ p0 = line.GetEndPoint(0), p1 = line.GetEndPoint(1);
                    Outline outline = new Outline(new XYZ(Math.Min(p0.X, p1.X), Math.Min(p0.Y, p1.Y), Math.Min(p0.Z, p1.Z)),
                        new XYZ(Math.Max(p0.X, p1.X), Math.Max(p0.Y, p1.Y), Math.Max(p0.Z, p1.Z)));
                    foreach (Element crossed in new FilteredElementCollector(doc).WherePasses(new BoundingBoxIntersectsFilter(outline)))
                    {
                        if (crossed.Id == related.Id || crossed.Category == null || !categories.Contains(crossed.Category.Id.IntegerValue))
                            continue;
                        List<PointAndElement> hits = null;
                        PointAndElement.FindIntersectionsMethod(line, crossed, ref hits, true);
                        foreach (PointAndElement hit in hits)
                        {
                            FamilyInstance inserted = faceBased
                                ? doc.Create.NewFamilyInstance((Face)hit.AdditionalData, hit.Point, line.Direction, familySymbol)
                                : doc.Create.NewFamilyInstance(hit.Point, familySymbol, StructuralType.NonStructural);
                            doc.Regenerate();
                            RotateFamilyInstance(related, inserted, faceBased);
                            HangersManager.AddNewAttachment(inserted, hit, connectionType);
                            CopyParametersFromConnectsToInsertedElement(crossed, inserted, BuiltInParameterGroup.PG_CONSTRAINTS);
                            elementSet.AddItem(related, inserted);
                        }
                    }
                }
                catch (Exception ex)
                {
                    DebugUtils.WriteLine(" InsetElementsFaceLocationCurveIntersection_new ", ex);
                }
            }
        }

        /// <summary>
        /// Connections: at each end of the related elements' location lines (beams, walls) that
        /// lies in a structural column, the family is placed at that end, turned along the line.
        /// </summary>
        protected void InsetElementsColumnConnection_new(UIApplication uiApp, FamilySymbol familySymbol, InsertedElementData elementSet, RuleParameterSet ruleParameterSet)
        {
            Document doc = uiApp.ActiveUIDocument.Document;
            List<Element> columns = CollectorUtils.GetElementsOfCategory(doc, BuiltInCategory.OST_StructuralColumns);
            foreach (Element related in RelatedElements)
            {
                try
                {
                    Curve curve = related.GetLocationCurveCurveRecalculated();
                    if (curve == null || !DocumentUtils.IsActiveUIDocument(uiApp, related.Document))
                        continue;
                    for (int end = 0; end < 2; end++)
                    {
                        XYZ point = curve.GetEndPoint(end);
                        if (!columns.Any(c => Contains(c.get_BoundingBox(null), point)))
                            continue;
                        FamilyInstance inserted = doc.Create.NewFamilyInstance(point, familySymbol, LevelUtils.Level(related), StructuralType.NonStructural);
                        doc.Regenerate();
                        RotateFamilyInstance(related, inserted, false);
                        elementSet.AddItem(related, inserted);
                    }
                }
                catch (Exception ex)
                {
                    DebugUtils.WriteLine(" InsetElementsColumnConnection_new ", ex);
                }
            }
        }

        private static List<int> GetConnect2Categories(Document doc, RuleParameterSet ruleParameterSet, string connectionType)
        {
            var categories = new List<int>();
            int category;
            if (int.TryParse(ruleParameterSet.GetValueString("Connect2Category"), out category) && category != -1)
                categories.Add(category);
            else
                foreach (DataRow row in InsertElementsControler.GetConnect2CategoryData(doc, connectionType).Rows)
                    if (row["Id"].ToString() != "-1")
                        categories.Add(int.Parse(row["Id"].ToString()));
            return categories;
        }

        private static XYZ GetInsertionPoint(Element element)
        {
            XYZ point = LocationUtils.GetLocationPointPoint(element);
            if (point != null)
                return point;
            Curve curve = LocationUtils.GetLocationCurveCurve(element);
            return curve == null ? null : CurveUtils.GetMiddlePointOfCurve(curve);
        }

        private static XYZ GetTangent(Curve curve, XYZ point)
        {
            Line line = curve as Line;
            if (line != null)
                return line.Direction.Normalize();
            double parameter = curve.Project(point).Parameter;
            return (curve.Evaluate(parameter + 1e-4, false) - curve.Evaluate(parameter - 1e-4, false)).Normalize();
        }

        private static bool Contains(BoundingBoxXYZ box, XYZ point)
        {
            return box != null
                && point.X >= box.Min.X - Tolerance && point.X <= box.Max.X + Tolerance
                && point.Y >= box.Min.Y - Tolerance && point.Y <= box.Max.Y + Tolerance
                && point.Z >= box.Min.Z - Tolerance && point.Z <= box.Max.Z + Tolerance;
        }
    }
}
