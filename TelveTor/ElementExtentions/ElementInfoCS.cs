/*
 * Builds a record of text fields for one Revit element for grids and tables: ids, document, phase,
 * category, family and type, room, space, zone, level, host, MEP system, connector shape and two
 * cost-estimate parameters. The full constructor and Init run Fill. Fill finds the space, then the
 * room (falling back through the space), then the host, then the level (falling back to the
 * host's), then marks and systems, and last a space taken from the room's point. Static helpers
 * find rooms and spaces through family instance properties or through a point that stands for the
 * element, and they turn infos into text values or DataTables. Many lookups sit in empty catches,
 * so a failing one leaves its fields null and the fill goes on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.StorageClasses;

namespace TelveTor.ElementExtentions
{
    /// <summary>
    /// Snapshot of one element's location, classification, host and system data for grids and reports
    /// (the C# form of the VB ElementInfo). Fields are filled once in the constructor.
    /// </summary>
    public class ElementInfoCS
    {
        /// <summary>Project parameters that hold the cost-estimate keynote and phase.</summary>
        public const string BID_KeynoteParameterName = "BID_Keynote";
        public const string BID_PhaseParameterName = "BID_Phase";

        /// <summary>
        /// The integer form of the element's ElementId.
        /// </summary>
        public int Id;
        /// <summary>The file name of the element's document.</summary>
        public string Document;
        /// <summary>Id-DocumentPath</summary>
        public string FullId;
        /// <summary>
        /// After Fill this holds the category, then " : ", then the family and type text, or only
        /// the category when that text is empty.
        /// </summary>
        public string FamilyTypeName;
        public string Department;
        public string RoomNumber;
        public string RoomName;
        public string Level;
        public string SpaceNumber;
        public string SpaceName;
        public string ZoneName;
        public string Phase;
        public string Category;
        public string Family;
        public string Type;
        public string Functionality;
        /// <summary>
        /// Set by SetHost, or by the "HostID" integer parameter when no other source gives a host.
        /// </summary>
        public Element HostElement;
        public string SystemType;
        public string SystemName;
        /// <summary>
        /// The host's integer id as text.
        /// </summary>
        public string HostID;
        public string HostMark;
        public string HostType;
        public string HostFamily;
        public string Mark;
        public string BID_Keynote;
        public string BID_Phase;
        /// <summary>
        /// Stays Invalid unless the element has a connector manager with at least one connector. In
        /// that case it holds the first connector's shape.
        /// </summary>
        public ConnectorProfileType connectorProfileType = ConnectorProfileType.Invalid;
        /// <summary>Data a caller keeps with the element (for example its opening pair).</summary>
        public object AdditionalData;
        public ISpecialStructWithElementId AdditionalElement;
        /// <summary>Set for elements that must not be edited (those of linked models).</summary>
        public bool ReadOnly;

        /// <summary>
        /// Created once and never replaced. Callers change its contents through
        /// AdditionalProperties or AddOrRefreshAdditionalProperty.
        /// </summary>
        private readonly AdditionalPropertyTable _additionalProperties = new AdditionalPropertyTable();
        private Element _element;
        private Room _room;
        private Space _space;
        /// <summary>
        /// Set through the out parameter of LevelUtils.GetLevelName, from the element or else from
        /// its host.
        /// </summary>
        private Level _levelObject;

        /// <summary>
        /// Every field keeps its default and Element is null until Init is called.
        /// </summary>
        public ElementInfoCS()
        {
        }

        public ElementInfoCS(Element element) : this(element, true)
        {
        }

        /// <summary>
        /// With no linked documents and no document entries, rooms and spaces are looked for only
        /// in the element's own document.
        /// </summary>
        public ElementInfoCS(Element element, bool initFull) : this(element, null, initFull, null)
        {
        }

        /// <summary>
        /// With initFull false only the element is kept. Rooms are also looked for in linkedDocuments,
        /// spaces in the documents of documentsInfo.
        /// </summary>
        public ElementInfoCS(Element element, List<Document> linkedDocuments, bool initFull, List<DocumentInfo> documentsInfo)
        {
            _element = element;
            // With a null element, or initFull false, every field keeps its default and only
            // Element is set.
            if (element != null && initFull) Fill(linkedDocuments, documentsInfo);
        }

        /// <summary>Takes the element and fills every field from it.</summary>
        public void Init(Element element)
        {
            // Fill is called without a null check, so element must not be null here.
            _element = element;
            Fill(null, null);
        }

        private void Fill(List<Document> linkedDocuments, List<DocumentInfo> documentsInfo)
        {
            Element element = _element;
            Id = element.Id.IntegerValue;
            // Only the file name part is kept here. FullId keeps the whole path, so two files with
            // the same name in different folders still give different FullIds. For example, id
            // 1234 in a file at "\a\b.rvt" gives FullId "1234-\a\b.rvt".
            Document = Path.GetFileName(element.Document.PathName);
            FullId = Id + "-" + element.Document.PathName;
            Phase phase = PhaseUtils.GetPhase(element);
            if (phase != null) Phase = phase.Name;
            if (element.Category != null) Category = element.Category.Name;

            // The space is passed by ref, so the family/type helper can supply or replace it
            // before the lookup below.
            Space space = element as Space;
            ElementInfoUtils.GetFamilyAndTypeInfo(element, ref Family, ref Type, ref FamilyTypeName, ref space);
            if (space == null)
            {
                // If the space lookup fails, the exception is swallowed and the room, host and
                // level are still filled.
                try { space = GetSpace(element, documentsInfo); }
                catch (Exception) { }
            }
            if (space != null)
            {
                SpaceNumber = space.Number;
                SpaceName = ParameterUtils.GetParameterValueString(space, BuiltInParameter.ROOM_NAME);
                ZoneName = ParameterUtils.GetParameterValueString(space, BuiltInParameter.MECH_ZONE_NAME);
            }
            else if (element is Zone)
            {
                ZoneName = element.Name;
            }

            // The room found for the element, else the space's own room, else only the number and
            // name of the room the space is associated with.
            _room = GetRoom(element, linkedDocuments);
            if (_room == null && space != null)
            {
                if (space.Room != null)
                {
                    _room = space.Room;
                }
                else
                {
                    // In this case Department stays null, because no Room object is available to
                    // read it from.
                    RoomNumber = ParameterUtils.GetParameterValueString(space, BuiltInParameter.SPACE_ASSOC_ROOM_NUMBER);
                    RoomName = ParameterUtils.GetParameterValueString(space, BuiltInParameter.SPACE_ASSOC_ROOM_NAME);
                }
            }
            if (_room != null)
            {
                Department = ParameterUtils.GetParameterValueString(_room, BuiltInParameter.ROOM_DEPARTMENT);
                RoomName = ParameterUtils.GetParameterValueString(_room, BuiltInParameter.ROOM_NAME);
                RoomNumber = ParameterUtils.GetParameterValueString(_room, BuiltInParameter.ROOM_NUMBER);
            }

            // Host data comes before the level, because the host's level is the fallback.
            FillHostData();
            // If the element gives no level name, the lookup is repeated on the host, and
            // _levelObject is then overwritten with the host's level.
            Level = LevelUtils.GetLevelName(element, out _levelObject);
            if (Level == null && HostElement != null) Level = LevelUtils.GetLevelName(HostElement, out _levelObject);

            // "Walls : Basic Wall : Generic"; only the category when there is no family or type.
            FamilyTypeName = string.IsNullOrEmpty(FamilyTypeName) ? Category : Category + " : " + FamilyTypeName;

            // The "as string" cast yields null when the value is not text, so a missing parameter
            // leaves Mark null.
            Mark = ParameterUtils.GetParameterValue(element, BuiltInParameter.ALL_MODEL_MARK) as string;
            SystemName = ParameterUtils.GetParameterValue(element, BuiltInParameter.RBS_SYSTEM_NAME_PARAM) as string;
            SetSystemType();
            if (HostElement != null) HostMark = ParameterUtils.GetParameterValue(HostElement, BuiltInParameter.ALL_MODEL_MARK) as string;
            BID_Keynote = ParameterUtils.GetParameterValueInstaceOrType(element, BID_KeynoteParameterName) as string;
            BID_Phase = ParameterUtils.GetParameterValueInstaceOrType(element, BID_PhaseParameterName) as string;
            SetConnectorProfileType();

            _space = space;
            // This runs only when no space was found at all. It takes the space at the room's
            // location point.
            if (_space == null && _room != null) SetSpaceByRoom();
        }

        public Element Element
        {
            get { return _element; }
        }

        public Room Room
        {
            get { return _room; }
        }

        public Space Space
        {
            get { return _space; }
        }

        public Level LevelObject
        {
            get { return _levelObject; }
        }

        /// <summary>Named values callers attach to the element (rules, hosting behaviour ...).</summary>
        public AdditionalPropertyTable AdditionalProperties
        {
            get { return _additionalProperties; }
        }

        public void AddOrRefreshAdditionalProperty(string name, object value)
        {
            // The dictionary indexer adds a new name or replaces the value already stored under
            // it. A null name throws.
            _additionalProperties[name] = value;
        }

        /// <summary>An info holding only the element and its host data.</summary>
        public static ElementInfoCS GetHostData(Element element)
        {
            // initFull is false, so only host data is filled and Fill does not run. A null element
            // gives an info whose fields are all null.
            ElementInfoCS info = new ElementInfoCS(element, false);
            if (element != null) info.FillHostData();
            return info;
        }

        public static Element GetHostElement(Element element)
        {
            return GetHostData(element).HostElement;
        }

        public static SpatialElement GetSpatialElement(ElementInfoCS info, bool roomFirst)
        {
            if (info == null) return null;
            SpatialElement space = info.Space, room = info.Room;
            // Example: with roomFirst true, no room and a known space, the space is returned.
            SpatialElement known = roomFirst ? room ?? space : space ?? room;
            // When the info holds neither a room nor a space, the lookup starts again from the
            // element.
            return known ?? GetSpatialElement(info.Element, roomFirst);
        }

        /// <summary>
        /// The element itself when it is a room or space; else the space (roomFirst false) or room
        /// (true) it stands in, else the other kind; null when there is none.
        /// </summary>
        public static SpatialElement GetSpatialElement(Element element, bool roomFirst)
        {
            if (element == null) return null;
            SpatialElement spatialElement = element as SpatialElement;
            // Room and Space both derive from SpatialElement, so a room is returned as it is even
            // when roomFirst is false.
            if (spatialElement != null) return spatialElement;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                SpatialElement space = null, room = null;
                // An exception from either property is treated as no result, and the point lookup
                // below still runs.
                try { space = instance.Space; } catch (Exception) { }
                try { room = instance.Room; } catch (Exception) { }
                SpatialElement found = roomFirst ? room ?? space : space ?? room;
                if (found != null) return found;
            }
            XYZ point = GetPoint(element);
            // Falls back to the spatial element at the element's point, in the element's own
            // document and phase.
            return point == null ? null : SpatialElementUtils.GetSpatialElementAtPoint(element.Document, PhaseUtils.GetPhase(element), point, roomFirst);
        }

        /// <summary>The room the element is (the element itself, a family instance's room, else at its point), also looked for in linkedDocuments.</summary>
        public static Room GetRoom(Element element, List<Document> linkedDocuments)
        {
            if (element == null) return null;
            Room room = element as Room;
            if (room != null) return room;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                // A failing Room property falls through to the point lookup.
                try { room = instance.Room; } catch (Exception) { }
                if (room != null) return room;
            }
            XYZ point = GetPoint(element);
            if (point == null) return null;
            room = element.Document.GetRoomAtPoint(point);
            // Each linked document is queried with the same point, unchanged, and the first room
            // found wins, in list order.
            if (room != null || linkedDocuments == null) return room;
            foreach (Document document in linkedDocuments)
            {
                room = document.GetRoomAtPoint(point);
                if (room != null) return room;
            }
            return null;
        }

        /// <summary>The space the element is in, also looked for (by the point taken into each link) in the documents of documentsInfo.</summary>
        public static Space GetSpace(Element element, List<DocumentInfo> documentsInfo)
        {
            if (element == null) return null;
            Space space = element as Space;
            if (space != null) return space;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null)
            {
                try { space = instance.Space; } catch (Exception) { }
                if (space != null) return space;
            }
            XYZ point = GetPoint(element);
            if (point == null) return null;
            // The element's own document is searched first. Links are searched only when nothing
            // is found here and documentsInfo is given.
            space = element.Document.GetSpaceAtPoint(point);
            if (space != null || documentsInfo == null) return space;
            DocumentInfo own = DocumentInfo.GetLinkedDocument(documentsInfo, element);
            // The point is first carried into main-document coordinates. Example: an element in a
            // link moved by (10,0,0) has its point (1,0,0) become (11,0,0). An element of the main
            // document keeps its point.
            XYZ inMain = own == null ? point : own.OfPointInMainDocument(point);
            foreach (DocumentInfo info in documentsInfo)
            {
                // The element's own document was already searched above, so it is skipped.
                if (info.document == null || info.document.Equals(element.Document)) continue;
                // Each other document's transform maps the main-document point back into that
                // document's coordinates before the lookup.
                space = info.document.GetSpaceAtPoint(info.OfPointInInstance(inMain));
                if (space != null) return space;
            }
            return null;
        }

        /// <summary>The value of a grid field (by its column name, e.g. "Room Name") or else of the element's parameter of that name, as text.</summary>
        public static string GetValueString(ElementInfoCS info, string fieldName, List<Document> documents)
        {
            if (info == null || fieldName == null) return null;
            // Spaces are removed first, so "Room Name" and "RoomName" both match. "Name" returns
            // FamilyTypeName.
            switch (fieldName.Replace(" ", ""))
            {
                case "Id": return info.Id.ToString();
                case "Document": return info.Document;
                case "FullId": return info.FullId;
                case "Name":
                case "FamilyTypeName": return info.FamilyTypeName;
                case "Department": return info.Department;
                case "RoomNumber": return info.RoomNumber;
                case "RoomName": return info.RoomName;
                case "Level": return info.Level;
                case "SpaceNumber": return info.SpaceNumber;
                case "SpaceName": return info.SpaceName;
                case "ZoneName": return info.ZoneName;
                case "Phase": return info.Phase;
                case "Category": return info.Category;
                case "Family": return info.Family;
                case "Type": return info.Type;
                case "Functionality": return info.Functionality;
                case "SystemType": return info.SystemType;
                case "SystemName": return info.SystemName;
                case "HostID": return info.HostID;
                case "HostMark": return info.HostMark;
                case "HostType": return info.HostType;
                case "HostFamily": return info.HostFamily;
                case "Mark": return info.Mark;
                case "BID_Keynote": return info.BID_Keynote;
                case "BID_Phase": return info.BID_Phase;
            }
            // Any other name is read as a parameter of the element or its type, using fieldName
            // with its spaces kept.
            Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(info.Element, fieldName);
            return ParameterUtils.GetParameterValueString(parameter, true);
        }

        /// <summary>An empty table of the shape GetElementsData fills: Index, Element, FamilyTypeName, Name, Category.</summary>
        public static DataTable GetElementsDataStructure()
        {
            DataTable table = new DataTable("Elements");
            // Only Index and Element are typed. The text columns use the DataTable default type.
            table.Columns.Add("Index", typeof(int));
            table.Columns.Add("Element", typeof(object));
            table.Columns.Add("FamilyTypeName");
            table.Columns.Add("Name");
            table.Columns.Add("Category");
            return table;
        }

        /// <summary>
        /// One row per element. FamilyTypeName is "Category : Family : Type" for elements that have a
        /// type, else the element's name (materials, types ...); initFull fills it from a full ElementInfoCS.
        /// </summary>
        public static DataTable GetElementsData(List<Element> elements, bool initFull)
        {
            DataTable table = GetElementsDataStructure();
            int index = 0;
            foreach (Element element in elements)
            {
                if (element == null) continue;
                string category = element.Category == null ? null : element.Category.Name;
                string familyTypeName = element.Name;
                // Elements without a type keep element.Name. A full info runs a complete Fill for
                // each element.
                if (initFull && element.GetTypeId() != ElementId.InvalidElementId)
                    familyTypeName = new ElementInfoCS(element, true).FamilyTypeName;
                // index counts only the rows actually added, so the indexes run from 0 without
                // gaps, even when null elements are skipped.
                table.Rows.Add(index++, element, familyTypeName, element.Name, category);
            }
            return table;
        }

        /// <summary>The infos as a table with one column per field; empty text becomes DBNull.</summary>
        public static DataTable ElementInfoList2DataTable(IEnumerable<ElementInfoCS> elements)
        {
            // LevelSection matches no field and is always DBNull in the table.
            string[] columns = { "Name", "Department", "RoomNumber", "RoomName", "Level", "SpaceNumber", "SpaceName", "Phase", "Category", "Family",
                "Type", "ZoneName", "Functionality", "Mark", "SystemType", "SystemName", "LevelSection", "HostID", "HostMark", "HostType", "HostFamily",
                "Document", "BID_Keynote", "BID_Phase" };
            DataTable table = new DataTable("Elements");
            table.Columns.Add("Id", typeof(int));
            foreach (string column in columns) table.Columns.Add(column);
            table.Columns.Add("Element", typeof(Element));
            foreach (ElementInfoCS info in elements)
            {
                DataRow row = table.NewRow();
                row["Id"] = info.Id;
                foreach (string column in columns)
                {
                    string value = column == "LevelSection" ? null : GetValueString(info, column, null);
                    // Both null and empty text are stored as DBNull, so the grid treats them the
                    // same.
                    row[column] = string.IsNullOrEmpty(value) ? (object)DBNull.Value : value;
                }
                row["Element"] = info.Element;
                table.Rows.Add(row);
            }
            return table;
        }

        private static XYZ GetPoint(Element element)
        {
            // The element must not be null. The point is the location point first, else the curve
            // midpoint, else the bounding box centre.
            LocationPoint point = element.Location as LocationPoint;
            if (point != null) return point.Point;
            LocationCurve curve = element.Location as LocationCurve;
            // Normalized parameter 0.5 is the middle of the curve's parameter range. For a line
            // from (0,0,0) to (10,0,0) it gives (5,0,0).
            if (curve != null) return curve.Curve.Evaluate(0.5, true);
            BoundingBoxXYZ box = element.get_BoundingBox(null);
            // A null view asks for the model bounding box. For a box from (0,0,0) to (4,2,6), the
            // centre is (2,1,3).
            return box == null ? null : (box.Min + box.Max) / 2;
        }

        /// <summary>
        /// The host from HOST_ID_PARAM, else a family instance's parent component or host, an opening's
        /// or divided surface's host, a rebar's host, else the curtain panel text "Family : Type", else
        /// the "HostID" project parameter; the first source that names the host wins.
        /// </summary>
        private void FillHostData()
        {
            // The whole method sits in one try block, so an exception part-way keeps the fields
            // already set and skips the rest.
            try
            {
                Parameter parameter = _element.get_Parameter(BuiltInParameter.HOST_ID_PARAM);
                if (parameter != null) SetHost(CollectorUtils.GetElement(_element.Document, parameter.AsElementId()));
                // An empty HostFamily and HostType is the test for "no host yet". A host that
                // gives neither can therefore be replaced by a later source.
                if (HostFamily == null && HostType == null)
                {
                    FamilyInstance instance = _element as FamilyInstance;
                    if (instance != null)
                    {
                        // A nested instance's parent component takes precedence over its Host.
                        if (instance.SuperComponent is FamilyInstance) SetHost(instance.SuperComponent);
                        if (HostFamily == null && HostType == null && instance.Host != null) SetHost(instance.Host);
                    }
                    else if (_element is Opening) SetHost(((Opening)_element).Host);
                    else if (_element is DividedSurface) SetHost(((DividedSurface)_element).Host);
                    else if (_element is Autodesk.Revit.DB.Structure.Rebar) SetHost(RebarUtils.GetHost((Autodesk.Revit.DB.Structure.Rebar)_element));
                }
                if (HostFamily == null && HostType == null)
                {
                    string panelText = ParameterUtils.GetParameterValueString(_element, BuiltInParameter.CURTAIN_WALL_SYSPANEL_TEXT);
                    string[] parts = panelText == null ? new string[0] : panelText.Split(':');
                    // Example: "Panel : Type A" gives HostFamily "Panel" and HostType "Type A".
                    // Text with no colon, or with more than one, is ignored.
                    if (parts.Length == 2)
                    {
                        HostFamily = parts[0].Trim();
                        HostType = parts[1].Trim();
                    }
                }
                // This depends on HostElement and not on the family or type. Panel text may have
                // set HostFamily and HostType while HostElement is still null.
                if (HostElement == null)
                {
                    parameter = _element.get_Parameter("HostID");
                    if (parameter != null && parameter.StorageType == StorageType.Integer && parameter.AsInteger() > 0)
                    {
                        // Only a positive integer value is used. Zero or a negative value leaves
                        // HostID and HostElement unset.
                        HostID = parameter.AsInteger().ToString();
                        HostElement = CollectorUtils.GetElement(_element.Document, parameter.AsInteger());
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void SetHost(Element host)
        {
            if (host == null) return;
            // Each call overwrites any host set by an earlier source.
            HostID = host.Id.IntegerValue.ToString();
            HostElement = host;
            string typeName = null;
            Space space = null;
            // typeName and space are throwaway locals, so only the host's family and type are
            // kept.
            ElementInfoUtils.GetFamilyAndTypeInfo(host, ref HostFamily, ref HostType, ref typeName, ref space);
        }

        private void SetSystemType()
        {
            // The duct system parameter is read first. The piping one is used only when the
            // element has no duct parameter.
            Parameter systemTypeParameter = _element.get_Parameter(BuiltInParameter.RBS_DUCT_SYSTEM_TYPE_PARAM) ?? _element.get_Parameter(BuiltInParameter.RBS_PIPING_SYSTEM_TYPE_PARAM);
            ElementId typeId = systemTypeParameter == null ? null : systemTypeParameter.AsElementId();
            Element systemType = CollectorUtils.GetElement(_element.Document, typeId);
            // SystemType stays null when no system type element is found.
            if (systemType != null) SystemType = systemType.Name;
        }

        private void SetConnectorProfileType()
        {
            ConnectorManager manager = null;
            MEPCurve curve = _element as MEPCurve;
            if (curve != null) manager = curve.ConnectorManager;
            FamilyInstance instance = _element as FamilyInstance;
            // A family instance's MEP model supplies the manager. Other elements that are not MEP
            // curves keep a null manager.
            if (instance != null && instance.MEPModel != null) manager = instance.MEPModel.ConnectorManager;
            // Only the first connector in enumeration order decides the shape.
            Connector connector = manager == null ? null : manager.Connectors.Cast<Connector>().FirstOrDefault();
            if (connector != null) connectorProfileType = connector.Shape;
        }

        private void SetSpaceByRoom()
        {
            LocationPoint point = _room.Location as LocationPoint;
            // The lookup runs in the element's document, which can differ from the room's document
            // when the room came from a linked model.
            Space space = point == null ? null : _element.Document.GetSpaceAtPoint(point.Point);
            if (space == null) return;
            _space = space;
            SpaceName = ParameterUtils.GetParameterValueString(space, BuiltInParameter.ROOM_NAME);
            SpaceNumber = space.Number;
        }
    }

    /// <summary>Named values kept with an element info.</summary>
    public class AdditionalPropertyTable : Dictionary<string, object>
    {
        /// <summary>The value stored under name, or null.</summary>
        public object GetValue(string name)
        {
            object value;
            // A null name returns null, where the dictionary itself would throw.
            return name != null && TryGetValue(name, out value) ? value : null;
        }
    }
}
