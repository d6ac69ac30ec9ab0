/*
 * Keeps a table that pairs each radiator with the window it was placed at, which may be a window
 * inside a linked model, and moves radiators back onto that window's room boundary. Init loads the
 * stored table through the base persistence class and ensures the LinkedElement column exists.
 * AddInsertedRadiatorData appends rows, and GetData resolves a row back into the radiator, the
 * link instance and the window, searching the linked document when the row names one.
 * CorrectRadiatorsPositions walks the rows, collects the UniqueIds of rows whose radiator or
 * window has gone, and shifts each remaining radiator horizontally onto a target point from
 * GetInsertedRadiatorData. LinkedDocumentInformationData must be set, as Init does, before rows
 * with linked windows can be resolved.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Calculate.Heating
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Data;
    using System.Windows.Media.Media3D;

    using TelveTor.DebugUtilities;
    using TelveTor.ElementUtils;
    using TelveTor.Geometry;
    using TelveTor.ElementExtentions;

    using Autodesk.Revit.DB.Structure;

    using ZenneNia.Extentions.Utilities;
    using ZenneNia.Extentions.Common.Persistence;
    using System.Xml;
    
    using ZenneNia.Extentions.Common.Serializations.RuleParameters;
    using TelveTor.Utilities.SerializationUtils;
    using ZenneNia.UnitUtilities;

    public class InsertedRadiatorDataPersistence : ProjectInfoPersistence
    {
        /// <summary>
        /// Link descriptions used to find a window's linked document; GetData,
        /// AddInsertedRadiatorData and GetInsertedRadiatorData all look windows up through it.
        /// </summary>
        public List<DocumentInfo> LinkedDocumentInformationData;
        /// <summary>
        /// Column holding the window's UniqueId, resolved against the document found for the Value
        /// column's link instance.
        /// </summary>
        protected static string _linkedElement_FieldName = "LinkedElement";

        /// <summary>
        /// Any exception is logged, and then an empty, uninitialised instance is returned if
        /// initNewOnFailure is set, otherwise null.
        /// </summary>
        public static new InsertedRadiatorDataPersistence Init(Document document, List<DocumentInfo> linkedDocumentInformationData, bool initNewOnFailure)
        {
            try
            {
                InsertedRadiatorDataPersistence result = new InsertedRadiatorDataPersistence();
                result.InitData(document, RadiatorParameters.InsertedRadiatorData1_SchemaName,
                new Guid(RadiatorParameters.InsertedRadiatorData1_GUID),
                RadiatorParameters.InsertedRadiatorData1_FieldName,
                RadiatorParameters.InsertedRadiatorData1_Documentation);

                // Tables stored before this column existed get it here, so later adds and lookups
                // by this column name do not throw.
                if (result._dataTable.Columns.Contains(_linkedElement_FieldName) == false)
                {
                    result._dataTable.Columns.Add(_linkedElement_FieldName);
                }

                result.LinkedDocumentInformationData = linkedDocumentInformationData;
                return result;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Init(Document document, List<LinkedDocInfo> linkedDocumentInformationData, bool initNewOnFailure)  ", ex);
            }
            if (initNewOnFailure)
            {
                return new InsertedRadiatorDataPersistence();
            }
            return null;
        }

        /// <summary>
        /// Overload for callers that do not need the created row.
        /// </summary>
        public void AddInsertedRadiatorData(Element radiator, Element window, bool serialize = false, string ruleParametersSet_Serialized = null)
        {
            DataRow dataRow = null;
            AddInsertedRadiatorData(ref dataRow, radiator, window, serialize, ruleParametersSet_Serialized);
        }

        /// <summary>
        /// A row is appended only when none exists yet for the radiator, so each radiator is
        /// recorded once; dataRow is set only in that case and otherwise keeps the value passed in.
        /// </summary>
        public virtual void AddInsertedRadiatorData(ref DataRow dataRow, Element radiator, Element window, bool serialize = false, string ruleParametersSet_Serialized = null)
        {
            try
            {
                if (_dataTable == null) return;

                String element_Uid = null;

                // For a window in a linked document, the host-side link instance's UniqueId is
                // stored so GetData can find that document again; for a host-model window the
                // value stays null.
                DocumentInfo linkedDocument = DocumentInfo.GetLinkedDocument(LinkedDocumentInformationData, window);
                if (linkedDocument != null && linkedDocument.instance != null)
                {
                    element_Uid = linkedDocument.instance.UniqueId;
                }

                DataView dv = GetDataView(radiator.UniqueId);
                // A null view ends the call before anything is saved.
                if (dv == null) return;

                if (dv.Count == 0)
                {
                    // Values are positional: radiator, link instance and window UniqueIds, read
                    // back by GetData from the Code, Value and LinkedElement columns.
                    dataRow = _dataTable.Rows.Add(radiator.UniqueId, element_Uid, window.UniqueId);
                }

                // Saving also happens when the radiator already had a row and nothing was added.
                if (serialize)
                {
                    Serialize(false);
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        /// <summary>
        /// Radiator and link instance are looked up in the host document, the window in the linked
        /// document matching the instance, or in the host document when no link matches; each out
        /// value is null when its element is gone.
        /// </summary>
        public void GetData(DataRow dr, out Element radiator, out Instance instance, out Element window)
        {
            radiator = CollectorUtils.GetElement(_document, dr[Code_FieldName].ToString());

            // z link docs...
            instance = CollectorUtils.GetElement(_document, dr[Value_FieldName].ToString()) as Instance;
            Document document = _document;
            String element_Uid = null;
            if (instance != null)
            {
                element_Uid = instance.UniqueId;
            }
            DocumentInfo linkedDocument = DocumentInfo.GetLinkedDocument(LinkedDocumentInformationData, element_Uid);
            if (linkedDocument != null)
            {
                document = linkedDocument.document;
            }

            window = CollectorUtils.GetElement(document, dr[_linkedElement_FieldName].ToString());
        }

        /// <summary>
        /// Same resolution as the row overload, but only when exactly one row exists for the
        /// radiator; with zero or several rows every out value stays null.
        /// </summary>
        public void GetData(Element radiator, out Instance instance, out Element window)
        {
            instance = null;
            window = null;
            DataView dv = GetDataView(radiator.UniqueId);
            if (dv.Count == 1)
            {
                DataRow dr = dv[0].Row;
                radiator = CollectorUtils.GetElement(_document, dr[Code_FieldName].ToString());

                // z link docs...
                instance = CollectorUtils.GetElement(_document, dr[Value_FieldName].ToString()) as Instance;
                Document document = _document;
                String element_Uid = null;
                if (instance != null)
                {
                    element_Uid = instance.UniqueId;
                }
                DocumentInfo linkedDocument = DocumentInfo.GetLinkedDocument(LinkedDocumentInformationData, element_Uid);
                if (linkedDocument != null)
                {
                    document = linkedDocument.document;
                }

                window = CollectorUtils.GetElement(document, dr[_linkedElement_FieldName].ToString());
            }
        }

        /// <summary>
        /// Removes rows whose radiator or window no longer resolves.
        /// </summary>
        protected static void ClearData(InsertedRadiatorDataPersistence2 result)
        {
            try
            {
                bool restart = true;
                // Removing a row during the foreach would invalidate the enumerator, so each
                // removal breaks out and the scan restarts from the first row; a table with n dead
                // rows is scanned up to n+1 times.
                while (restart)
                {
                    restart = false;

                    foreach (DataRow dr in result._dataTable.Rows)
                    {
                        // A row whose lookup throws is kept.
                        try
                        {
                            Element radiator = null;
                            Instance instance = null;
                            Element window = null;

                            result.GetData(dr, out radiator, out instance, out window);

                            if (radiator == null || window == null)
                            {
                                result._dataTable.Rows.Remove(dr);
                                restart = true;
                                break;
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {   
            }
        }
        
        /// <summary>
        /// A missing radiator has its stored UniqueId recorded, a missing window leads to
        /// DeleteElement on the radiator, and in both cases nothing is moved.
        /// </summary>
        public virtual void CorrectRadiatorsPositions(DataRow dr, ref List<string> deletedUids)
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
                GetInsertedRadiatorData(window, radiator, ref checkPoint, ref lpRadiator);
                // lpRadiator stays null when the target computation failed before reading the
                // radiator's location; the radiator is then left where it is.
                if (lpRadiator != null)
                {
                    // Radiators whose size-lock parameter is true are never moved.
                    if(ParameterUtils.GetParameterValueAsBooleanNotNullable(radiator, RadiatorParameters.SizeLock_ParameterName))
                    {
                        return;
                    }
                    double delta = checkPoint.DistanceTo(lpRadiator);
                    // Distances up to 0.001 in internal units are ignored. Example: radiator at
                    // (10, 5, 1) and checkPoint (10.5, 5, 1) give delta 0.5 and a move by (0.5, 0,
                    // 0); checkPoint takes the radiator's Z, so the move is always horizontal.
                    if (delta > 0.001)
                    {
                        XYZ vect = checkPoint - lpRadiator;
                        TransformationUtils.MoveElement(radiator, vect, true);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" CorrectRadiatorsPositions(DataRow dr, ref List<string> deletedUids)  ", ex);
            }
        }

        /// <summary>
        /// Overload for callers that need only the target point and the radiator's location.
        /// </summary>
        public void GetInsertedRadiatorData(Element window, Element radiator, ref XYZ checkPoint, ref XYZ lpRadiator)
        {
            SpatialElement spatialElement = null;
            XYZ wallOrientation = null;
            GetInsertedRadiatorData(window, radiator, ref checkPoint, ref lpRadiator, out spatialElement, out wallOrientation);
        }

        /// <summary>
        /// checkPoint is the point of the window's room boundary nearest the window, at the
        /// radiator's height; the room or space and the wall's facing direction are returned too.
        /// On an exception, values keep whatever they held when it was thrown.
        /// </summary>
        public void GetInsertedRadiatorData(Element window, Element radiator, ref XYZ checkPoint, ref XYZ lpRadiator, out SpatialElement spatialElement, out XYZ wallOrientation)
        {
            spatialElement = null;
            wallOrientation = null;
            try
            {
                ElementInfoCS windowInfo = new ElementInfoCS(window, (List<Document>)null, true, LinkedDocumentInformationData);
                Wall wallOrg = windowInfo.HostElement as Wall;
                // A window nested in another family has no wall host of its own, so the wall is
                // taken from its parent component's host.
                if (wallOrg == null)
                {
                    FamilyInstance fiWindowInfo = windowInfo.Element as FamilyInstance;
                    if (fiWindowInfo != null)
                    {
                        wallOrg = (fiWindowInfo.SuperComponent as FamilyInstance).Host as Wall;
                    }
                }

                spatialElement = ElementInfoCS.GetSpatialElement(windowInfo, false);
                SpatialElementBoundaryOptions opt = new SpatialElementBoundaryOptions();
                // Finish places the boundary on wall finish faces rather than wall centerlines.
                opt.SpatialElementBoundaryLocation = SpatialElementBoundaryLocation.Finish;
                List<Curve> spatialElementBoundary = SpatialElementUtils.GetBoundaryCurveList(spatialElement, opt);

                XYZ lpWindow_Transformed = null;
                lpRadiator = LocationUtils.GetLocationPointPoint(radiator);
                DocumentInfo linkedDocument = DocumentInfo.GetLinkedDocument(LinkedDocumentInformationData, window);
                // A linked window's point and wall orientation are in the link's coordinates and
                // are mapped into the host model with the link instance's transform, so they share
                // coordinates with the radiator.
                if (linkedDocument != null)
                {
                    XYZ lpWindow = LocationUtils.GetLocationPointPoint(window);
                    lpWindow_Transformed = linkedDocument.instance.GetTransform().OfPoint(lpWindow);

                    if (wallOrg != null)
                    {
                        wallOrientation = linkedDocument.instance.GetTransform().OfVector(wallOrg.Orientation);
                    }
                }
                if (lpWindow_Transformed == null)
                {
                    lpWindow_Transformed = LocationUtils.GetLocationPointPoint(window);
                }
                // A host-model window's orientation is used as is; with no wall found the access
                // throws, is swallowed, and wallOrientation stays null.
                if (wallOrientation == null)
                {
                    try
                    {
                        wallOrientation = wallOrg.Orientation;
                    }
                    catch { }
                }

                XYZ nearestPoint = null;
                // nearestPoint is filled by reference with the boundary point closest to the
                // window's location.
                CurveArrayUtils.GetNearestCurve(spatialElementBoundary, lpWindow_Transformed, ref nearestPoint);
                checkPoint = new XYZ(nearestPoint.X, nearestPoint.Y, lpRadiator.Z);

            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        /// <summary>
        /// Every main-table row is processed, then all collected UniqueIds go to
        /// RefreshSerialization in one call and the document is regenerated.
        /// </summary>
        public virtual void CorrectRadiatorsPositions()
        {
            try
            {
                List<string> deletedUids = new List<string>();
                DataTable dt = GetDataTableMain();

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
    }
}
