using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.GeometryUtils;
using TelveTor.ElementUtils.StorageClasses;
using TelveTor.Geometry;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using ZenneNia.Extentions.InsertElements.InsertElements;
using ZenneNia.Extentions.MEP.Common.Peristance;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.MEP.Common
{
    /// <summary>
    /// Smart hangers: hangers placed on MEP curves by the insert rules keep, in their
    /// InsertedElementInfo record, the rule that placed them, their host's size and what they are
    /// attached to above ("V", a deck, floor or beam) or beside ("H", a wall or column). When the
    /// host changes, the hangers are attached again, or deleted for the rule to place them anew.
    /// </summary>
    public class HangersManager
    {
        public const string ConnectionType_RuleParameterName = "ConnectionType";
        public const string ConnectionType_V_RuleParameterName = "V";
        public const string ConnectionType_H_RuleParameterName = "H";
        public const string DeckSlope_ParameterName = "Deck Slope";
        public const string DistanceToDeck_ParameterName = "Distance To Deck";
        public const string DistanceToWall_ParameterName = "Distance To Wall";

        /// <summary>The search reach when the rule gives no "IntersectionMaxDistance".</summary>
        private const double UnboundedDistance = 999000;

        private readonly UIApplication _uiApp;
        private readonly string _transactionName;

        public HangersManager(UIApplication uiApp, string transactionName)
        {
            _uiApp = uiApp;
            _transactionName = transactionName;
        }

        /// <summary>
        /// Records on the hanger the rule that placed it on host, the rule instance (one per host
        /// and run) and the host's size. Needs an open transaction.
        /// </summary>
        public static void AddRule(FamilyInstance hanger, Element host, RulesConfigurationItem rule, string ruleInstanceGuid)
        {
            if (hanger == null)
                return;
            InsertedElementInfo info = InsertedElementInfo.GetPersistedOrNew(hanger, ruleInstanceGuid);
            info.Rule = rule;
            info.HostInfo = new InsertedElementHostInfo(host);
            info.PersistOn(hanger);
        }

        /// <summary>Records on the hanger the element it is attached to ("V" or "H"). Needs an open transaction.</summary>
        public static void AddNewAttachment(FamilyInstance hanger, PointAndElement attachedTo, string connectionType)
        {
            if (hanger == null)
                return;
            InsertedElementInfo info = InsertedElementInfo.GetPersistedOrNew(hanger, null);
            info.NewAttachment(hanger, attachedTo == null ? null : attachedTo.Element, connectionType);
            info.PersistOn(hanger);
        }

        /// <summary>The profile of an MEP curve (from its first connector); Invalid for other elements.</summary>
        public static ConnectorProfileType GetShape(Element host)
        {
            MEPCurve curve = host as MEPCurve;
            if (curve != null)
            {
                foreach (Connector connector in curve.ConnectorManager.Connectors)
                    return connector.Shape;
            }
            return ConnectorProfileType.Invalid;
        }

        /// <summary>
        /// A hanger attached beside an element: turns it about the vertical through its location so
        /// that it faces the element.
        /// </summary>
        public void ProceedHorizontal(FamilyInstance hanger, Element attachedTo)
        {
            XYZ location = LocationUtils.GetLocationPointPoint(hanger);
            if (location == null || attachedTo == null)
                return;
            XYZ target;
            Curve curve = attachedTo.GetLocationCurveCurve();
            if (curve != null)
                target = ProjectionUtils.GetPointProjected(MakeUnbound(curve), location);
            else
            {
                BoundingBoxXYZ box = attachedTo.get_BoundingBox(null);
                target = box == null ? null : (box.Min + box.Max) / 2;
            }
            if (target == null)
                return;
            XYZ toTarget = new XYZ(target.X - location.X, target.Y - location.Y, 0);
            if (toTarget.GetLength() < 1e-6)
                return;
            double angle = hanger.FacingOrientation.AngleOnPlaneTo(toTarget, XYZ.BasisZ);
            if (Math.Abs(angle) > 1e-6)
                TransformationUtils.RotateElement(hanger, LineUtils.NewLineBound(location, location + XYZ.BasisZ), angle, true);
        }

        /// <summary>
        /// The points where the line of the attachment's direction through the hanger meets the
        /// element the attachment names (found in the model or its links); attachedElement is that
        /// element, null when it is gone.
        /// </summary>
        public List<PointAndElement> GetIntersection(FamilyInstance hanger, AttachedToInfo attachment, Curve hostCurve, out Element attachedElement)
        {
            attachedElement = null;
            var result = new List<PointAndElement>();
            XYZ location = LocationUtils.GetLocationPointPoint(hanger);
            if (location == null || attachment == null || string.IsNullOrEmpty(attachment.UID))
                return result;
            XYZ direction = GetSearchDirection(attachment.ConnectionType, hostCurve);
            foreach (DocumentInfo info in new DocumentContainer(_uiApp, true).AllDocumentsInfo)
            {
                Element element = info.document.GetElement(attachment.UID);
                if (element == null)
                    continue;
                attachedElement = element;
                result.AddRange(FindIntersections(info, element, location, direction, null));
                break;
            }
            return result;
        }

        /// <summary>
        /// The points found the way the rule finds them: along the rule's connection type and
        /// direction, on elements of its "Connect2Category" (-1: every category of the connection
        /// type), within "IntersectionMaxDistance", in the model and its links.
        /// </summary>
        public List<PointAndElement> GetIntersectionsByRule(FamilyInstance hanger, RulesConfigurationItem rule)
        {
            var result = new List<PointAndElement>();
            if (hanger == null || rule == null || rule.RuleParameters == null)
                return result;
            Element host = HostUtils.GetHost(hanger);
            Curve hostCurve = host == null ? null : host.GetLocationCurveCurveRecalculated();
            XYZ location = LocationUtils.GetLocationPointPoint(hanger);
            RuleParameterSet rules = rule.RuleParameters;
            string connectionType = rules.GetValueString(ConnectionType_RuleParameterName);
            if (location == null || string.IsNullOrEmpty(connectionType))
                return result;

            Document doc = hanger.Document;
            List<int> categories = new List<int>();
            int category;
            if (!int.TryParse(rules.GetValueString("Connect2Category"), out category) || category == -1)
            {
                foreach (DataRow row in InsertElementsControler.GetConnect2CategoryData(doc, connectionType).Rows)
                    if (row["Id"].ToString() != "-1")
                        categories.Add(int.Parse(row["Id"].ToString()));
            }
            else
                categories.Add(category);

            double maxDistance = UnboundedDistance;
            double distance = rules.GetValueDouble("IntersectionMaxDistance", 0);
            if (Math.Abs(distance) > 0.001)
                maxDistance = MyUnit.CovertToAPI(distance, doc, UnitType.UT_Length);
            string direction = rules.GetValueString("ConnectionDirection");
            XYZ vector = GetSearchDirection(connectionType, hostCurve);
            // "B" and "L" search against the direction, "A" both ways.
            if (direction == "B" || direction == "L")
                vector = vector.Negate();

            foreach (DocumentInfo info in new DocumentContainer(_uiApp, true).AllDocumentsInfo)
            {
                XYZ start = info.OfPointInInstance(location);
                XYZ v = info.OfVectorInInstance(vector);
                XYZ from = direction == "A" ? start - v * maxDistance : start;
                BoundingBoxIntersectsFilter filter = new BoundingBoxIntersectsFilter(new Outline(Min(from, start + v * maxDistance), Max(from, start + v * maxDistance)));
                foreach (Element element in new FilteredElementCollector(info.document).WherePasses(filter))
                {
                    if (element.Category == null || !categories.Contains(element.Category.Id.IntegerValue) || element.Id == hanger.Id)
                        continue;
                    foreach (PointAndElement found in FindIntersections(info, element, location, vector, null))
                    {
                        double along = (found.Point - location).DotProduct(vector);
                        if (along <= maxDistance && (direction == "A" ? along >= -maxDistance : along >= -1e-9))
                            result.Add(found);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Attaches the hanger to the nearest of the points: records the attachment, sets the
        /// distance to the deck ("V") or wall ("H") from the host's location line, copies the
        /// element's constraint parameters and, beside a wall, turns the hanger to it. With
        /// regenerate, the document is regenerated afterwards.
        /// </summary>
        public void AttachHanger(FamilyInstance hanger, Element host, string connectionType, List<PointAndElement> intersections, bool regenerate)
        {
            XYZ location = LocationUtils.GetLocationPointPoint(hanger);
            if (hanger == null || location == null || intersections == null || intersections.Count == 0)
                return;
            PointAndElement nearest = PointAndElement.GetNearestPoint(location, intersections);
            AddNewAttachment(hanger, nearest, connectionType);

            Curve hostCurve = host == null ? null : host.GetLocationCurveCurveRecalculated();
            XYZ fromPoint = hostCurve == null ? location : ProjectionUtils.GetPointProjected(hostCurve, nearest.Point) ?? location;
            string parameterName = connectionType == ConnectionType_H_RuleParameterName ? DistanceToWall_ParameterName : DistanceToDeck_ParameterName;
            Parameter distance = hanger.GetParameter(parameterName);
            if (distance != null && !distance.IsReadOnly)
                distance.Set(fromPoint.DistanceTo(nearest.Point));

            ElementInserRules.CopyParametersFromConnectsToInsertedElement(nearest.Element, hanger, BuiltInParameterGroup.PG_CONSTRAINTS);
            if (connectionType == ConnectionType_H_RuleParameterName)
                ProceedHorizontal(hanger, nearest.Element);
            if (regenerate)
                hanger.Document.Regenerate();
        }

        /// <summary>
        /// Brings the smart hangers in line with their hosts: a hanger whose host changed length or
        /// width is deleted with the others its rule placed on that host (to be inserted anew by
        /// the rule); the others are attached again to their deck and wall. Returns the number of
        /// smart hangers found. Needs an open transaction.
        /// </summary>
        public int UpdateHangers(Document doc)
        {
            var reinsert = new InsertedElementInfoUpdateHellper();
            int count = 0;
            foreach (FamilyInstance hanger in new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList())
            {
                InsertedElementInfo info = InsertedElementInfo.GetPersisted(hanger);
                if (info == null)
                    continue;
                count++;
                try
                {
                    if (info.IsReinsertNeeded(HostUtils.GetHost(hanger)))
                        reinsert.Add(hanger, info);
                    else
                        info.Update(hanger, this);
                }
                catch (Exception ex)
                {
                    DebugUtils.WriteLine(" UpdateHangers " + _transactionName, ex);
                }
            }
            reinsert.Update(doc);
            return count;
        }

        /// <summary>Up for "V"; for "H", across the host's line in plan.</summary>
        private static XYZ GetSearchDirection(string connectionType, Curve hostCurve)
        {
            if (connectionType == ConnectionType_H_RuleParameterName && hostCurve != null)
                return VectorUtils.GetCrossProduct(VectorUtils.GetVectorOfCurveByXY(hostCurve), XYZ.BasisZ).Normalize();
            return XYZ.BasisZ;
        }

        /// <summary>The faces of element (in the document of info) the line through location along direction meets, in model coordinates.</summary>
        private static List<PointAndElement> FindIntersections(DocumentInfo info, Element element, XYZ location, XYZ direction, List<PointAndElement> result)
        {
            result = result ?? new List<PointAndElement>();
            Line line = LineUtils.NewLineUnbound(info.OfPointInInstance(location), info.OfVectorInInstance(direction));
            List<PointAndElement> found = null;
            PointAndElement.FindIntersectionsMethod(line, element, ref found, false);
            ReferencePlane plane = element as ReferencePlane;
            if (plane != null)
            {
                XYZ hit = IntersectionUtils.LinePlaneIntersection(plane.Plane, line);
                if (hit != null)
                    found.Add(new PointAndElement(hit, plane, plane.Plane));
            }
            foreach (PointAndElement pae in found)
                result.Add(new PointAndElement(info.OfPointInMainDocument(pae.Point), pae.Element, pae.AdditionalData));
            return result;
        }

        private static Curve MakeUnbound(Curve curve)
        {
            Line line = curve as Line;
            return line == null ? curve : LineUtils.MakeLineUnbound(line);
        }

        private static XYZ Min(XYZ a, XYZ b)
        {
            return new XYZ(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
        }

        private static XYZ Max(XYZ a, XYZ b)
        {
            return new XYZ(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));
        }
    }
}
