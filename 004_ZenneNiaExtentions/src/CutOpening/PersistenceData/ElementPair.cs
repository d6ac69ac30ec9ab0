/*
 * Keeps one cutting element (an MEP curve, window or door) paired with its host (wall, floor,
 * ceiling, roof, column or framing) and with the opening family instance cut into that host. The
 * pair is stored to XML; fields marked XmlIgnore live only for the current session. FindChanges
 * and DefineChange, or FindStructuralChanges and DefineStructuralChange for wall-hosted windows
 * and doors, compare the model with the stored data and set PairStateType. InsertUpdatePair or
 * InsertUpdateStructuralOpening then act on that state by inserting, moving, resizing, retyping or
 * deleting the opening. Static helpers group, compare and convert pairs for lists and joins.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Xml.Serialization;
using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.IFC;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.StorageClasses;
using TelveTor.Geometry;
using TelveTor.Utilities;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Common.Enums;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using ZenneNia.UnitUtilities;
using ZenneNia.Extentions.CutOpening.HelperClasses;
using Autodesk.Revit.DB.Structure;
using ZenneNia.Extentions.Common.Openings;
using TelveTor;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    /// <summary>
    /// Pair of host and cutting elements and additional data.
    /// </summary>
    public class ElementPair : OpeningInfo
    {
        /// <summary>
        /// Identifier of opening.
        /// </summary>
        public int Id = -1;

        /// <summary>
        /// Unique identifier of the inserted opening.
        /// </summary>
        public string GUID;

        /// <summary>
        /// Inserted opening element.
        /// </summary>
        [XmlIgnore()]
        public Autodesk.Revit.DB.Element oElement;

        /// <summary>
        /// Current state of the pair as a result of detection changes.
        /// </summary>
        public ElementChangeType PairStateType = ElementChangeType.Add;

        /// <summary>
        /// Current state of the pair as a result of detection changes.
        /// </summary>
        [XmlIgnore()]
        public ElementChangeType PairStateTypeInSession = ElementChangeType.None;

        /// <summary>
        /// Indicates that current pair data were modified directly in current project by the user in Advance Steel interface.
        /// </summary>
        [XmlIgnore()]
        public bool changedInSession;

        /// <summary>
        /// The value for marking string.
        /// </summary>
        public string MarkingValue = string.Empty;

        /// <summary>
        /// If opening elevation should be calculated.
        /// </summary>
        public bool LockOpeningShape;

        /// <summary>
        /// Shared parameter for opening marking.
        /// </summary>
        public ParameterInfoBase MarkingParameter;
        /// <summary>
        /// Shared parameter for opening elevation.
        /// </summary>
        public ParameterInfoBase ElevationParameter;
        /// <summary>
        /// Shared parameter for opening shape.
        /// </summary>
        public ParameterInfoBase ShapeParameter;

        /// <summary>
        /// System of calculation.
        /// </summary>
        public CalculationSystem ElevationSystem = CalculationSystem.Project;

        /// <summary>
        /// The code of system of calculation.
        /// </summary>
        [XmlIgnore()]
        public string ElevationCalculationCode
        {
            // Two-letter code handed to CalculateElevations: the system letter followed by the
            // position letter.
            get
            {
                // With the defaults CalculationSystem.Project and CalculationType.Bottom this
                // gives "P" + "B" = "PB".
                return this.ElevationSystemString + this.ElevationPositionString;
            }
        }

        /// <summary>
        /// The string value of system of calculation.
        /// </summary>
        [XmlIgnore()]
        public string ElevationSystemString
        {
            // First letter of the CalculationSystem member name, in upper case.
            get
            {
                // Enum.GetName returns the member name, such as "Project", and Substring(0, 1)
                // keeps "P". A numeric value that matches no member makes GetName return null, so
                // Substring throws.
                return System.Enum.GetName(typeof(CalculationSystem), this.ElevationSystem).Substring(0, 1).ToUpper();
            }
        }

        /// <summary>
        /// Elevation calculation type.
        /// </summary>
        public CalculationType ElevationPosition = CalculationType.Bottom;

        /// <summary>
        /// The string value of elevation calculation position.
        /// </summary>
        [XmlIgnore()]
        public string ElevationPositionString
        {
            // First letter of the CalculationType member name, in upper case.
            get
            {
                // Same rule as ElevationSystemString: CalculationType.Bottom gives "B".
                return System.Enum.GetName(typeof(CalculationType), this.ElevationPosition).Substring(0, 1).ToUpper();
            }
        }

        /// <summary>
        /// Cuts vertical length of opening.
        /// </summary>
        public double CutOffset;
        /// <summary>
        /// Cuts additional vertical length on top of opening.
        /// </summary>
        public double AdditionalTopCutOffset;
        /// <summary>
        /// Cuts additional vertical length on bottom of opening.
        /// </summary>
        public double AdditionalBottomCutOffset;

        /// <summary>
        /// Location point of actaul inserted opening in Revit.
        /// </summary>
        public XYZPoint InsertedPoint;
        /// <summary>
        /// Location point of opening from elements previously inserted in Advance Steel (referenced by GUID).
        /// </summary>
        [XmlIgnore()]
        public XYZPoint CalculatedInsertPoint;

        /// <summary>
        /// True indicates full intesection of pipe with wall, false - so far only partial longest intesection of pipe with wall is handled as opening.
        /// </summary>
        [XmlIgnore()]
        public bool FullIntersect = true;

        /// <summary>
        /// The dimensions which were loaded from XML file in project.
        /// </summary>
        public DimensionsInfo Dimentions;
        /// <summary>
        /// The actual inserted dimensions which were modified in Revit itself.
        /// </summary>
        public DimensionsInfo InsertedDimentions;

        /// <summary>
        /// The face normal on which lies opening(for face based openings).
        /// </summary>
        public XYZPoint WidthVector;
        /// <summary>
        /// The face normal on which lies opening(for face based openings).
        /// </summary>
        public XYZPoint HeightVector;

        /// <summary>
        /// The name of level on which opening was inserted initially.
        /// </summary>
        public string LevelName;

        /// <summary>
        /// The elevation of host element initially.
        /// </summary>
        public double LevelElementElevetion;

        /// <summary>
        /// Current element form of opening.
        /// </summary>
        public OpeningShape ElementForm = OpeningShape.Rectangle;

        /// <summary>
        /// Previous element form of opening.
        /// </summary>
        public OpeningShape CurrentElementForm = OpeningShape.Rectangle;

        /// <summary>
        /// The pair unique identifier.
        /// </summary>
        public string PairGuid;

        /// <summary>
        /// The host object data.
        /// </summary>
        public HostElement HostElement;

        /// <summary>
        /// The cutting element data.
        /// </summary>
        public CuttingElement CuttingElement;

        /// <summary>
        /// Backing store for SubElementPairs. Null or empty means the pair is not a join of other
        /// openings; IsOpeningJoined and the recursive lookups depend on that.
        /// </summary>
        private List<ElementPair> _subPairs;
        /// <summary>
        /// Sub openings if joined.
        /// </summary>
        public List<ElementPair> SubElementPairs
        {
            // Returns the same list instance, so callers that add to it change this pair's join.
            get
            {
                return _subPairs;
            }
            // Replaces the list by reference; the pairs in it are not copied.
            set
            {
                _subPairs = value;
            }
        }

        /// <summary>
        /// Openings joinery settings.
        /// </summary>
        [XmlIgnore()]
        public JoineryData JoinerySettings;

        /// <summary>
        /// Opening model as steel element.
        /// </summary>
        [XmlIgnore()]
        public Autodesk.Revit.DB.Outline OpeningOutlineForJoin;

        /// <summary>
        /// Creates an empty pair with a new unique identifier.
        /// </summary>
        public ElementPair()
        {
            // Every new pair gets a fresh GUID. XmlSerializer also runs this constructor and then
            // overwrites PairGuid with the stored value, so a loaded pair keeps its saved
            // identity.
            this.PairGuid = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// Creates a pair of cutting and host elements.
        /// </summary>
        /// <param name="pipe">Cutting element.</param>
        /// <param name="host">Host element.</param>
        public ElementPair(Autodesk.Revit.DB.Element pipe, Autodesk.Revit.DB.Element host)
            : this()
        {
            // The cutting and host records carry the pair's GUID so that each can be traced back
            // to this pair when it is handled on its own.
            this.CuttingElement = new CuttingElement(pipe);
            this.CuttingElement.PairGuid = this.PairGuid;
            // HostElement is built from the host before its Id is read, so the host record exists
            // even if the Id read below fails.
            this.HostElement = new HostElement(host);
            this.HostElement.PairGuid = this.PairGuid;
            // If reading host.Id throws, OriginalHostId keeps its default and construction still
            // finishes.
            try
            {
                this.HostElement.OriginalHostId = host.Id.IntegerValue;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Clears the data of the inserted opening.
        /// </summary>
        public void ResetOpening()
        {
            // Only the link to the inserted instance is cleared; the cutting, host, dimension and
            // offset data stay, so the pair can be inserted again.
            this.oElement = null;
            this.GUID = "";
            // -1 matches the field's initial value and marks the pair as not inserted.
            this.Id = -1;
        }

        /// <summary>
        /// Checks if element is opening and refers to window or door.
        /// </summary>
        /// <param name="elementInfo">Element information.</param>
        /// <returns>True - if element is window or door, false - otherwise.</returns>
        public static bool IsWindowDoor(TelveTor.ElementExtentions.ElementInfoCS elementInfo)
        {
            // Unwraps an ElementInfoCS. A null info, a null element or any exception gives false.
            try
            {
                // Both checks are needed because an ElementInfoCS can exist without a Revit
                // element.
                if (elementInfo != null && elementInfo.Element != null)
                {
                    return IsWindowDoor(elementInfo.Element);
                }
            }
            catch
            {
            }

            // Reached for null input and after a swallowed exception.
            return false;
        }

        /// <summary>
        /// Checks if element is opening and refers to window or door.
        /// </summary>
        /// <param name="element">Revit element for test.</param>
        /// <returns>True - if element is window or door, false - otherwise.</returns>
        public static bool IsWindowDoor(Autodesk.Revit.DB.Element element)
        {
            // Category membership is tested on the integer category id against
            // GlobalParametersOpenings.StructuralOpeningCategories.
            try
            {
                // An element with no category, such as some internal elements, fails here instead
                // of throwing.
                if (element != null && element.Category != null &&
                    GlobalParametersOpenings.StructuralOpeningCategories.Contains(element.Category.Id.IntegerValue))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Refreshes PairStateType for the window and door path before
        /// InsertUpdateStructuralOpening runs.
        /// </summary>
        public void FindStructuralChanges(CutDocumentManager docManager)
        {
            // Without a document manager no linked instance or model query is possible, so the
            // state is left as it is.
            if (docManager == null)
                return;

            // A pair still waiting in Add keeps that state, so a pending insertion is not replaced
            // by a change found on an opening that does not exist yet.
            if (this.PairStateType != ElementChangeType.Add)
                this.PairStateType = this.DefineStructuralChange(docManager);
        }

        //Define chnages for element which data is saved in XML (if element is not null) or for ne created pair between points .
        public ElementChangeType DefineStructuralChange(CutDocumentManager docManager)
        {
            // Starts as None. If something throws later, the catch returns whatever was set before
            // the failure.
            ElementChangeType pairChange = ElementChangeType.None;
            try
            {
                // Pairs with no inserted opening are not classified here and stay None.
                if (this.oElement != null)
                {
                    //.Check link instance first
                    Autodesk.Revit.DB.Instance linkInstance = null;
                    // A non-blank LinkedDocInstancesGUID means the cutter lives in a linked model,
                    // so its link instance must still be loaded before anything else is checked.
                    if (!String.IsNullOrWhiteSpace(CuttingElement.LinkedDocInstancesGUID))
                    {
                        // The instance is kept for later, where its transform maps the cutter's
                        // point into host-model coordinates.
                        linkInstance = docManager.GetRVTInstanceForCuttingElement(this) as Autodesk.Revit.DB.Instance;
                        if (linkInstance == null)
                        {
                            // The linked file instance is gone, so no further check can be made.
                            pairChange = ElementChangeType.DeletedLinkedFileInstance;
                            return pairChange;
                        }
                    }

                    Element oCuttingElement = CuttingElement.oElement;

                    // A missing cutter element means the window or door was removed;
                    // UpdateStructuralPair then deletes the opening.
                    if (oCuttingElement == null)
                    {
                        pairChange = ElementChangeType.DeletedLinkedWindow;
                        return pairChange;
                    }
                    else
                    {
                        // CheckIfExistsGoodOpening takes a list, so the single opening is wrapped
                        // in one.
                        List<Element> openings = new List<Element>();
                        openings.Add(this.oElement);
                        bool exitsts = CommonOpening.CheckIfExistsGoodOpening(oCuttingElement, openings);
                        if (!exitsts)
                        {
                            // Provisional result. The checks below may replace it with ChangeHost
                            // or upgrade it to ChangePositionSize.
                            pairChange = ElementChangeType.ChangeDimension;
                        }

                        // The host-based checks need the stored host. Without it the code searches
                        // for a new wall instead.
                        if (HostElement.oElement != null)
                        {
                            // Reads the host the opening is actually attached to now, which may
                            // differ from the stored host.
                            ElementInfoCS openingHost = ElementInfoCS.GetHostData(this.oElement);
                            // UniqueIds are compared in lower case, so ids that differ only in
                            // letter case count as the same host.
                            if (openingHost != null && openingHost.HostElement != null && HostElement.oElement != null
                                && openingHost.HostElement.UniqueId.ToLower() != HostElement.oElement.UniqueId.ToLower()
                                )
                            {
                                // A host change takes priority over a dimension or position
                                // change.
                                pairChange = ElementChangeType.ChangeHost;
                            }
                            else
                            {
                                // The cutter's location point is in its own model's coordinates.
                                XYZ point = LocationUtils.GetLocationPointPoint(CuttingElement.oElement);

                                // For a linked cutter the link transform maps the point into the
                                // host model; a cutter in the host model is used as is.
                                XYZ pointTransformed = (linkInstance != null) ? linkInstance.GetTransform().OfPoint(point) : point;
                                XYZ translation;
                                // The translation it returns is not used here; FixPosition
                                // computes it again when it moves the opening.
                                bool isValid = IsValidPosition(oElement, pointTransformed, HostElement.oElement as Wall, out translation);
                                if (isValid == false)
                                {
                                    // A failed dimension check combined with a wrong position
                                    // becomes the combined state, so UpdateStructuralOpening fixes
                                    // both.
                                    if (pairChange == ElementChangeType.ChangeDimension)
                                    {
                                        pairChange = ElementChangeType.ChangePositionSize;
                                    }
                                    else
                                    {
                                        // Only the position is wrong; the dimensions passed.
                                        pairChange = ElementChangeType.ChangePosition;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // The stored host is gone, so the code asks whether the window now
                            // sits in some other valid wall.
                            List<PointAndElement> validWalls = ModelDataAnalyzer.FindValidWallsForCuttingWindow(docManager.CurrentProjectDocument, CuttingElement.oElement, linkInstance);
                            if (CollectionUtils.IsNullOrEmptyIList(validWalls) == false)
                            {
                                // At least one wall still fits the window, so the pair is kept and
                                // marked as needing a host change.
                                pairChange = ElementChangeType.ChangeHost;
                            }
                            else
                            {
                                // No wall can host the window any more, so the opening is to be
                                // removed.
                                pairChange = ElementChangeType.Delete;
                            }
                        }
                    }
                }
            }
            catch { }
            // Returns the last state set; None means the model still matches the stored pair.
            return pairChange;
        }

        /// <summary>
        /// Acts on the state set by FindStructuralChanges. The return value says whether anything
        /// was done, and changeResult reports Inserted or Updated.
        /// </summary>
        public bool InsertUpdateStructuralOpening(CutDocumentManager cutDocumentManager,
            FamilySymbol openingFs, ref ElementChangeTypeResult changeResult)
        {
            // None is filtered here and again in the switch, so a pair with nothing to do returns
            // false and leaves changeResult untouched.
            if (cutDocumentManager != null && PairStateType != ElementChangeType.None)
            {
                switch (PairStateType)
                {
                    case ElementChangeType.INVALID:
                    case ElementChangeType.None:
                        // INVALID and None need no action.
                        return false;
                    case ElementChangeType.Add:
                        // Insertion uses openingFs as the starting type; a matching sized type may
                        // be found or created from it.
                        this.AddStructuralOpening(cutDocumentManager, openingFs);
                        if (this.oElement != null)
                        {
                            // After a successful insertion the pair is in sync, so its state is
                            // reset to None and its identity is taken from the new instance.
                            this.PairStateType = ElementChangeType.None;
                            changeResult = ElementChangeTypeResult.Inserted;

                            // GUID and Id are stored so that the pair can find its opening again
                            // after the XML is reloaded.
                            this.GUID = oElement.UniqueId;
                            this.Id = oElement.Id.IntegerValue;

                            return true;
                        }
                        // Insertion failed; the state stays Add, so the next run tries again.
                        return false;
                    case ElementChangeType.Delete:
                    default:
                        // Delete and every other change state go through UpdateStructuralPair,
                        // which either deletes or repairs the opening.
                        this.UpdateStructuralPair(cutDocumentManager);
                        changeResult = ElementChangeTypeResult.Updated;
                        // Reported as updated whether or not the repair steps inside succeeded,
                        // because UpdateStructuralPair returns nothing.
                        return true;
                }
            }
            // No manager or no pending change.
            return false;
        }

        /// <summary>
        /// Wraps InsertStructuralOpening, swallows any exception and stores the result in oElement.
        /// A null openingFs leaves oElement unchanged.
        /// </summary>
        public void AddStructuralOpening(CutDocumentManager cutDocumentManager,
            FamilySymbol openingFs)
        {
            try
            {
                if (openingFs != null)
                {
                    // lastSymbol is only threaded through to type creation; its final value is not
                    // used here.
                    string lastSymbol = "";
                    oElement = InsertStructuralOpening(cutDocumentManager, openingFs, ref lastSymbol);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Inserts the window or door opening into each wall that FindValidWallsForCuttingWindow
        /// reports for the cutter, resizing or creating a family type to match. lastSymbol is
        /// passed on to CreateNewType. Returns the last opening created, or null.
        /// </summary>
        public FamilyInstance InsertStructuralOpening(CutDocumentManager cutDocumentManager,
            FamilySymbol openingFs, ref string lastSymbol)
        {
            FamilyInstance openingElement = null;
            if (openingFs != null)
            {
                try
                {
                    Instance linkInstance = null;
                    // Linked cutter: without its loaded link instance the wall search cannot place
                    // the window in host coordinates, so nothing is inserted.
                    if (!String.IsNullOrWhiteSpace(CuttingElement.LinkedDocInstancesGUID))
                    {
                        linkInstance = cutDocumentManager.GetRVTInstanceForCuttingElement(this) as Instance;
                        if (linkInstance == null)
                        {
                            return null;
                        }
                    }

                    // Each candidate pairs a wall with an insertion point. AdditionalData is
                    // expected to hold an XYZ that supplies the height.
                    List<PointAndElement> validWalls =
                       ModelDataAnalyzer.FindValidWallsForCuttingWindow(cutDocumentManager.CurrentProjectDocument, CuttingElement.oElement, linkInstance);
                    if (CollectionUtils.IsNullOrEmptyIList(validWalls) == false)
                    {
                        // Start values of 1 are used for any dimension that GetDimensions does not
                        // overwrite.
                        double inD = 1;
                        double outD = 1;
                        // outD and inD are read from the cutter in its own document, which is the
                        // linked document for a linked cutter.
                        CommonOpening.GetDimensions(CuttingElement.oElement, ref outD, ref inD, CuttingElement.oElement.Document);

                        // Each candidate wall gets its own attempt, and a failure on one wall is
                        // swallowed so the rest are still tried.
                        foreach (PointAndElement validWall in validWalls)
                        {
                            try
                            {
                                FamilySymbol newFs = null;

                                // A type whose size is not driven by type parameters can be used
                                // directly, because the size is written later as instance
                                // parameters.
                                if (!CommonOpening.IsDimensionsTypeParam(openingFs))
                                {
                                    newFs = openingFs;
                                }
                                else if (CommonOpening.IsDimensionsEqual(openingFs, CuttingElement.oElement))
                                {
                                    newFs = openingFs;
                                }
                                else
                                {
                                    // Looks for an existing type of the same family with these
                                    // dimensions before making a new one.
                                    newFs = CommonOpening.FindFamilySymbolInFamily(openingFs.Family,
                                        outD, inD, cutDocumentManager.CurrentProjectDocument);
                                }

                                // No matching type exists, so one is created from openingFs with
                                // the cutter's dimensions and returned through newFs.
                                if (newFs == null)
                                {
                                    CommonOpening.CreateNewType(cutDocumentManager.CurrentProjectDocument,
                                        openingFs, null, ref lastSymbol,
                                        CuttingElement.oElement,
                                        outD, inD, ref newFs);
                                }

                                if (newFs != null)
                                {
                                    // X and Y come from the wall candidate and Z from
                                    // AdditionalData. If AdditionalData is not an XYZ, the cast
                                    // gives null, the access throws, and this wall is skipped by
                                    // the loop's catch.
                                    XYZ point = new XYZ(
                                        validWall.Point.X,
                                        validWall.Point.Y,
                                        (validWall.AdditionalData as XYZ).Z);

                                    Document document = cutDocumentManager.CurrentProjectDocument;
                                    // The sub-transaction makes creation and the location reset
                                    // succeed or fail together, so a failure leaves no half-placed
                                    // instance behind.
                                    SubTransaction subtr = new SubTransaction(document);
                                    subtr.Start();
                                    try
                                    {
                                        // Hosted placement on the wall, at the wall's level, as a
                                        // non-structural instance.
                                        openingElement = cutDocumentManager.CurrentProjectDocument.Create.NewFamilyInstance(
                                            point, newFs, validWall.Element, TelveTor.ElementUtils.LevelUtils.Level(validWall.Element), StructuralType.NonStructural);

                                        try
                                        {
                                            // Zero-length move; after it the location point is set
                                            // explicitly to the computed point.
                                            TransformationUtils.MoveElement(openingElement, XYZ.Zero, true);
                                            (openingElement.Location as LocationPoint).Point = point;
                                            // Committed only after the point was set without
                                            // error.
                                            subtr.Commit();
                                        }
                                        catch
                                        {
                                            //Normal part from AR model and round part from VV model for the same opening was intered in host wall.
                                            openingElement = null;
                                            // Setting the location failed, so the instance is
                                            // discarded and the sub-transaction rolled back.
                                            subtr.RollBack();
                                        }
                                    }
                                    catch
                                    {
                                        // A failure in NewFamilyInstance lands here; rollback runs
                                        // only if the sub-transaction is still open, because the
                                        // inner catch may already have rolled back.
                                        if (subtr.GetStatus() == TransactionStatus.Started)
                                        {
                                            subtr.RollBack();
                                        }
                                    }
                                    finally
                                    {
                                        // Runs on every path so that the sub-transaction is never
                                        // left undisposed.
                                        subtr.Dispose();
                                    }
                                    // Further work runs only for an instance that survived the
                                    // commit.
                                    if (openingElement != null)
                                    {
                                        try
                                        {
                                            TransformationUtils.MoveElement(openingElement, XYZ.Zero, true);

                                            // Regeneration brings the new instance's orientation
                                            // up to date before the facing checks read it.
                                            cutDocumentManager.RegenerateDocument();

                                            // To Flip Family Instance If Needed
                                            openingElement.flipFacing();
                                            // Two flips leave the facing where it started;
                                            // FlipFacingIfNeeded then sets the final facing
                                            // against the wall.
                                            openingElement.flipFacing();

                                            CommonOpening.FlipFacingIfNeeded(openingElement, validWall.Element as Wall);
                                        }
                                        catch
                                        {

                                        }

                                        double height_double = 0;

                                        // outD is converted with MyUnit.CovertToAPI into the value
                                        // written to INSTANCE_WIDTH_PARAM below.
                                        height_double = MyUnit.CovertToAPI(outD, cutDocumentManager.CurrentProjectDocument);

                                        double width_double = 0;

                                        // inD is converted the same way and written to
                                        // INSTANCE_HEIGHT_PARAM below.
                                        width_double = MyUnit.CovertToAPI(inD, cutDocumentManager.CurrentProjectDocument);

                                        // The converted sizes are written as instance parameters,
                                        // so the same type can serve differently sized windows
                                        // when it is not sized by type parameters.
                                        ParameterUtils.SetParameterValue(openingElement, BuiltInParameter.INSTANCE_HEIGHT_PARAM, width_double);

                                        ParameterUtils.SetParameterValue(openingElement, BuiltInParameter.INSTANCE_WIDTH_PARAM, height_double);

                                        try
                                        {
                                            // A final zero-length move after the parameter writes;
                                            // any error here is ignored.
                                            TransformationUtils.MoveElement(openingElement, XYZ.Zero, true);
                                        }
                                        catch
                                        {
                                        }
                                    }
                                }
                            }
                            catch { }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors outside the per-wall loop, such as in the wall search, are written to
                    // the debug log instead of being thrown.
                    DebugUtils.WriteLine(ex);
                }
            }

            // Null if no wall fitted or every insertion failed.
            return openingElement;
        }

        /// <summary>
        /// Deletes the opening when the cutter is gone or the state calls for removal, and repairs
        /// it otherwise.
        /// </summary>
        private void UpdateStructuralPair(CutDocumentManager cutDocumentManager)
        {
            // A missing cutter is treated like any deletion state, whatever PairStateType says.
            if (CuttingElement.oElement == null ||
                PairStateType == ElementChangeType.Delete ||
                PairStateType == ElementChangeType.DeletedLinkedWindow ||
                PairStateType == ElementChangeType.DeletedLinkedFileInstance)
            {
                // The state is set to Delete after the removal, so callers see the pair as
                // removed.
                DocumentUtils.DeleteElement(this.oElement);
                this.PairStateType = ElementChangeType.Delete;
                return;
            }

            // All remaining states are handled as repairs.
            UpdateStructuralOpening(cutDocumentManager);
        }

        /// <summary>
        /// Carries out the repair that matches PairStateType. Exceptions are swallowed, so a failed
        /// repair leaves the opening unchanged.
        /// </summary>
        private void UpdateStructuralOpening(CutDocumentManager cutDocumentManager)
        {
            try
            {
                switch (PairStateType)
                {
                    // Cut offsets need no geometry change on this path.
                    case ElementChangeType.ChangeCutOffset:
                        break;
                    case ElementChangeType.ChangeDimension:
                        // Only the size or type is adjusted to the window's current dimensions.
                        FixDimension(this.oElement, this.CuttingElement.oElement);
                        break;
                    case ElementChangeType.ChangePosition:
                        // Only moved back onto the window's projection onto the wall.
                        FixPosition(cutDocumentManager);
                        break;
                    case ElementChangeType.ChangePositionSize:
                        // The size is fixed first, then the position is corrected for the resized
                        // opening.
                        FixDimension(this.oElement, this.CuttingElement.oElement);
                        FixPosition(cutDocumentManager);
                        break;
                    case ElementChangeType.ChangeForm:
                        //Delete this opening and insert it again from scratch, keeping this element pair.

                        FamilySymbol fs = ((FamilyInstance)this.oElement).Symbol;
                        // Without a symbol there is nothing to reinsert, so the opening is kept.
                        if (fs == null)
                            break;

                        // The old instance is removed before reinsertion so that two openings do
                        // not cut the same window.
                        DocumentUtils.DeleteElement(this.oElement);
                        this.oElement = null;

                        try
                        {
                            string lastSymbol = "";
                            // Reinserted with the old symbol, sized to the window's current
                            // dimensions.
                            this.oElement = InsertStructuralOpening(cutDocumentManager, fs, ref lastSymbol);

                            if (this.oElement != null)
                            {
                                // The stored GUID and Id must follow the new instance, or the next
                                // load would not find it.
                                this.GUID = oElement.UniqueId;
                                this.Id = oElement.Id.IntegerValue;

                                // The new opening may land in a different wall, so the stored host
                                // is refreshed from the actual host.
                                ElementInfoCS openingHost = ElementInfoCS.GetHostData(this.oElement);
                                if (openingHost != null && openingHost.HostElement != null && HostElement.oElement != null)
                                {
                                    this.HostElement = new HostElement(openingHost.HostElement);
                                }
                            }
                        }
                        catch
                        {
                        }

                        break;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Moves the opening to the window's projection onto the host wall. Returns true only when
        /// a move was needed and succeeded.
        /// </summary>
        private bool FixPosition(CutDocumentManager cutDocumentManager)
        {
            bool isSucceded = false;
            try
            {
                Autodesk.Revit.DB.Instance linkInstance = null;
                // For a linked window the link transform is needed to bring its point into host
                // coordinates.
                if (!String.IsNullOrWhiteSpace(CuttingElement.LinkedDocInstancesGUID))
                {
                    linkInstance = cutDocumentManager.GetRVTInstanceForCuttingElement(this) as Autodesk.Revit.DB.Instance;
                    if (linkInstance == null)
                    {
                        PairStateType = ElementChangeType.DeletedLinkedFileInstance;
                    }
                }

                // The window's location point before any transform.
                Autodesk.Revit.DB.XYZ point = TelveTor.Geometry.LocationUtils.GetLocationPointPoint(CuttingElement.oElement);
                Autodesk.Revit.DB.XYZ pointTransformed = (linkInstance != null) ? linkInstance.GetTransform().OfPoint(point) : point;
                Autodesk.Revit.DB.XYZ translation;
                // IsValidPosition also returns the translation from the opening's current point to
                // the expected one.
                bool isValid = IsValidPosition(oElement, pointTransformed, HostElement.oElement as Autodesk.Revit.DB.Wall, out translation);
                if (isValid == false)
                {
                    // The translation is applied only when the position is off; a correct position
                    // returns false with no move.
                    if (TelveTor.ElementUtils.TransformationUtils.MoveElement(oElement, translation, true))
                    {
                        isSucceded = true;
                    }
                }
            }
            catch
            {

            }

            // False both for an already correct position and for a failure.
            return isSucceded;
        }

        /// <summary>
        /// Makes the opening's size match the window's current dimensions. It writes instance
        /// parameters, keeps the type, or switches to a matching type, in that order of preference.
        /// Returns true on success.
        /// </summary>
        private bool FixDimension(Autodesk.Revit.DB.Element opening, Autodesk.Revit.DB.Element window)
        {
            double width = 0;
            double height = 0;

            // Dimensions of the window, read against the opening's document.
            CommonOpening.GetDimensions(window,
                ref width, ref height, opening.Document);

            double width_op = 0;
            double height_op = 0;

            // Dimensions of the opening, used only in the equality test below.
            CommonOpening.GetDimensions(opening,
                ref width_op, ref height_op, opening.Document);

            FamilySymbol newFs = null;
            // A type whose size is not type-driven is kept and sized through instance parameters.
            if (!CommonOpening.IsDimensionsTypeParam(((FamilyInstance)opening).Symbol))
            {
                newFs = ((FamilyInstance)opening).Symbol;
                Autodesk.Revit.DB.Element element = opening;
                // Values are converted with MyUnit.CovertToAPI before they are written, as in
                // InsertStructuralOpening.
                double height_double = MyUnit.CovertToAPI(width, element.Document);

                double width_double = MyUnit.CovertToAPI(height, element.Document);

                ParameterUtils.SetParameterValue(element, BuiltInParameter.INSTANCE_HEIGHT_PARAM, width_double);

                ParameterUtils.SetParameterValue(element, BuiltInParameter.INSTANCE_WIDTH_PARAM, height_double);
                // Reported as done without checking whether the parameter writes took effect.
                return true;
            }
            else if (DoubleUtilities.IsDoublesEqual(width, width_op) && DoubleUtilities.IsDoublesEqual(height, height_op))
            {
                return true;
            }
            else
            {
                // Looks in the same family for a type with the window's dimensions.
                Autodesk.Revit.DB.FamilySymbol fs = CommonOpening.FindFamilySymbolInFamily(
                        ((FamilyInstance)opening).Symbol.Family, width, height, opening.Document);

                if (fs == null)
                {
                    string lastSymbol = "";
                    // No such type exists, so one is created from the current symbol and returned
                    // through fs.
                    CommonOpening.CreateNewType(opening.Document, (opening as FamilyInstance).Symbol,
                        null, ref lastSymbol, window, width, height, ref fs);
                }

                if (fs != null)
                {
                    try
                    {
                        // Regeneration before the type change lets the new type's geometry apply
                        // to current data.
                        opening.Document.Regenerate();
                        opening.ChangeTypeId(fs.Id);
                        return true;
                    }
                    catch
                    {
                    }
                }
            }

            // No type could be found or created, or the type change failed.
            return false;
        }

        /// <summary>
        /// Inserts a face-based opening into a beam or column where the cutter's line passes
        /// through it. A cutter running along the member's axis gets no opening, and neither does a
        /// crossing that does not give exactly one entry and one exit.
        /// </summary>
        public void AddOpeningInStructuralFraming(UIApplication uiApp)
        {
            // Converts the stored location line of the cutter into a global Revit line.
            Line globalCoordLine = this.CuttingElement.LocationLine.GetGeometryLine(uiApp);

            // Without a host element there is no geometry to intersect.
            if (HostElement.oElement == null)
                return;

            // A cutter lying along the member's location line would cut its full length, so that
            // case is skipped.
            bool isColinear = CommonForPROandSimple.CheckLocationLineColinearityWithBeamLocationLine(globalCoordLine, this.HostElement.oElement as FamilyInstance);

            if (!isColinear)
            {
                List<XYZ> intersectionPoints = new List<XYZ>();
                List<Tuple<Face, Transform>> intersectingFaces = new List<Tuple<Face, Transform>>();

                CommonForPROandSimple.GetOuterIntersectionDataFromBeam(uiApp, this.HostElement.oElement, globalCoordLine,
                    ref intersectionPoints, ref intersectingFaces);

                // Exactly two points and two faces are required: the entry and the exit.
                if (intersectionPoints != null &&
                    intersectionPoints.Count == 2 &&
                    intersectingFaces != null &&
                    intersectingFaces.Count == 2)
                {
                    AddOpeningInStructuralFraming(uiApp, intersectionPoints, intersectingFaces);
                }
            }
        }

        /// <summary>
        /// Computes sizes and the insertion point from the two crossing points and faces, inserts
        /// the opening on the first face, sizes it and corrects its position. When dummyCalulate is
        /// true, only CalculatedInsertPoint is set and any existing oElement is sized. Exceptions
        /// are swallowed.
        /// </summary>
        private void AddOpeningInStructuralFraming(UIApplication uiApp,
            List<XYZ> intersectingPoints,
            List<Tuple<Face, Transform>> intersectingFaces,
            bool dummyCalulate = false)
        {
            try
            {
                XYZ transitionVector = null;

                double object_width = 0;
                double object_height = 0;
                double hostThickness = 0;
                double horizontal_d = 0;
                double vertical_d = 0;
                double horizontal_delta = 0;
                // Fills in the transition vector, half sizes, host thickness and the horizontal
                // and vertical spans. If the face data are unusable, all of them stay 0 or null.
                PrecalculateInitialDimmensionsData(uiApp, intersectingPoints,
                    intersectingFaces, ref transitionVector, ref object_width, ref object_height,
                    ref hostThickness, ref horizontal_d, ref vertical_d,
                        ref horizontal_delta);


                // A sloped or offset round opening uses its Dim1 half for the width as well.
                DefineIfRoundOpeningShouldBeReplacedByRectangular(
                    horizontal_delta, vertical_d, ref object_width);

                // The family type is chosen by the opening's current shape, so a round and a
                // rectangular opening use different symbols.
                Autodesk.Revit.DB.FamilySymbol newFs =
                    Common.Openings.CutDocumentManager.GetOpeningSymbolByOpeningShape(uiApp.ActiveUIDocument.Document, this.CurrentElementForm);

                if (newFs != null)
                {
                    // The first crossing point is the insertion point on the entry face.
                    XYZ point = intersectingPoints[0];
                    // Stored so that later comparisons can use the calculated point even if the
                    // insertion fails.
                    this.CalculatedInsertPoint = new XYZPoint(point);

                    if (!dummyCalulate)
                    {
                        // The opening is placed on the entry face; its position is corrected
                        // afterwards by the transition vector.
                        this.oElement = InsertOpeningFaceBasedOpening(uiApp, intersectingFaces[0].Item1, newFs, point, transitionVector);
                    }

                    if (this.oElement != null)
                    {
                        // Dimensions are written before the move and rotation below.
                        this.SetOpeningDimmensionsInFraming(
                            object_width, object_height, vertical_d, horizontal_delta, hostThickness);

                        // Moves and rotates the opening only after its size is set.
                        CorrectOpeningsPossition(uiApp, transitionVector);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Creates a face-based family instance at insertionPoint. The reference-direction argument
        /// is a zero vector, and the document is regenerated before returning. transitionVector is
        /// not used here.
        /// </summary>
        private FamilyInstance InsertOpeningFaceBasedOpening(
            UIApplication uiApp,
            Face face,
            FamilySymbol oFamilySymbol,
            XYZ insertionPoint,
            XYZ transitionVector)
        {
            FamilyInstance openingElement = null;

            XYZ useless = new XYZ(0, 0, 0);

            Autodesk.Revit.DB.Reference faceReference = face.Reference;
            // Faces with no reference, such as faces from linked or transformed geometry, use the
            // overload that takes the Face itself.
            if (faceReference == null)
            {
                openingElement = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(
                   face, insertionPoint, useless, oFamilySymbol);
            }
            else
            {
                // A face with a reference uses the Reference overload.
                openingElement = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(
                 faceReference, insertionPoint, useless, oFamilySymbol);
            }

            // Regenerated so that callers see the new instance's location and parameters.
            uiApp.ActiveUIDocument.Document.Regenerate();

            return openingElement;
        }

        /// <summary>
        /// Derives the sizing data for framing from the two crossing points and faces. Example:
        /// crossing points 0.5 apart in plan through a member 0.3 thick give horizontal_delta =
        /// sqrt(0.5² − 0.3²) = 0.4.
        /// </summary>
        private void PrecalculateInitialDimmensionsData(UIApplication uiApp, List<XYZ> intersectingPoints, List<Tuple<Face, Transform>> intersectingFaces, ref XYZ transitionVector, ref double object_width, ref double object_height, ref double hostThickness, ref double horizontal_d, ref double vertical_d, ref double horizontal_delta)
        {
            XYZ p0i = intersectingPoints[0];
            XYZ p1i = intersectingPoints[1];

            XYZ originTop = null;
            XYZ originBottom = null;
            XYZ insertionFaceNormal = null;

            // The first face gives the normal and top origin; the second gives the bottom origin.
            ExtractTopBottomFacesForPlaneCreation(
                intersectingFaces, ref originTop, ref originBottom, ref insertionFaceNormal);

            // Without a bottom origin or a normal no plane can be built, and every output keeps
            // its incoming value.
            if (originBottom != null && insertionFaceNormal != null)
            {
                try
                {
                    // Both planes share the entry face's normal, so they are parallel and the
                    // distance between them is the member's depth along that normal.
                    Plane topPlane = uiApp.ActiveUIDocument.Document.Application.Create.NewPlane(insertionFaceNormal, originTop);
                    Plane bottomPlane = uiApp.ActiveUIDocument.Document.Application.Create.NewPlane(insertionFaceNormal, originBottom);

                    if (bottomPlane != null)
                    {
                        // Projecting the entry point onto the far plane gives the point straight
                        // across the member.
                        XYZ pointProjectedOnBottom =
                            ProjectionUtils.PointProjectionOnPlane(bottomPlane, intersectingPoints[0]);

                        if (pointProjectedOnBottom != null)
                        {
                            // The midpoint of the two crossings, projected onto the entry-face
                            // plane, is the centre of the opening on that face.
                            XYZ pointProjectedOnTop =
                                ProjectionUtils.PointProjectionOnPlane(topPlane,
                                    PointUtils.GetMiddlePoint(p0i, p1i));

                            // A shift under 0.001 is ignored, so transitionVector stays null and
                            // no move is made later.
                            if (pointProjectedOnTop != null &&
                                pointProjectedOnTop.DistanceTo(p0i) > 0.001)
                            {
                                transitionVector = (pointProjectedOnTop - p0i);
                            }

                            // Distance from the entry point to its projection on the far face,
                            // which is the thickness crossed by the opening.
                            hostThickness = pointProjectedOnBottom.DistanceTo(p0i);

                            // Half sizes are used because the formulas below build each full size
                            // from two halves.
                            object_height = Dimentions.Dim1 / 2; // object height = 1/2 of a
                            object_width = Dimentions.Dim2 / 2; // object width = 1/2 of b

                            // For a tilted face the crossing points are rotated about the beam
                            // axis first, so that the plan and height spans are measured relative
                            // to the face.
                            this.RotatePointsOfIntersectionIfNormalOfPlaneIsRotated(
                                HostElement.oElement, ref p0i, ref p1i, insertionFaceNormal);

                            XYZ xy1 = new XYZ(p0i.X, p0i.Y, 0);
                            XYZ xy2 = new XYZ(p1i.X, p1i.Y, 0);
                            // Plan distance between the crossings, with Z dropped.
                            horizontal_d = xy1.DistanceTo(xy2);

                            xy1 = new XYZ(0, 0, p0i.Z);
                            xy2 = new XYZ(0, 0, p1i.Z);
                            // Height difference between the crossings, with X and Y dropped.
                            vertical_d = xy1.DistanceTo(xy2);

                            horizontal_delta = 0;
                            // Only a crossing longer in plan than the thickness has a sideways
                            // run. Example: a plan length of 0.5 through a thickness of 0.3 gives
                            // sqrt(0.25 − 0.09) = 0.4; a plan length of 0.3 gives 0.
                            if (horizontal_d - hostThickness > 0.001)
                            {
                                horizontal_delta = Math.Sqrt(Math.Pow(horizontal_d, 2) - Math.Pow(hostThickness, 2));
                            }
                        }
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// Reads the insertion normal and the top origin from the first face and the bottom origin
        /// from the second. Planar and cylindrical faces are accepted; any other face leaves its
        /// outputs null.
        /// </summary>
        private static void ExtractTopBottomFacesForPlaneCreation(
            List<Tuple<Face, Transform>> lFace, ref XYZ originTop, ref XYZ originBottom, ref XYZ insertionFaceNormal)
        {
            try
            {
                PlanarFace face1 = lFace[0].Item1 as PlanarFace;
                PlanarFace face2 = lFace[1].Item1 as PlanarFace;

                CylindricalFace cylface1 = lFace[0].Item1 as CylindricalFace;
                CylindricalFace cylface2 = lFace[1].Item1 as CylindricalFace;

                if (face1 != null || cylface1 != null)
                {
                    // A cylindrical face's normal is taken at UV (0,0), one fixed point on the
                    // surface.
                    insertionFaceNormal = (face1 != null) ? face1.Normal :
                        cylface1.ComputeNormal(new UV());

                    // A non-null transform maps the face from its instance coordinates into the
                    // model.
                    if (lFace[0].Item2 != null)
                    {
                        insertionFaceNormal = lFace[0].Item2.OfVector(insertionFaceNormal);
                    }

                    // The face origin is the point the plane is built through.
                    originTop = (face1 != null) ?
                        face1.Origin : cylface1.Origin;

                    originTop = (lFace[0].Item2 == null) ?
                        originTop : lFace[0].Item2.OfPoint(originTop);
                }

                if (face2 != null || cylface2 != null)
                {
                    // Bottom origin from the second face, read in the same way as the top origin.
                    originBottom = (face2 != null) ?
                       face2.Origin : cylface2.Origin;

                    // The first face's transform is used for the bottom origin as well.
                    originBottom = (lFace[0].Item2 == null) ?
                        originBottom : lFace[0].Item2.OfPoint(originBottom);
                }

            }
            catch { }
        }

        /// <summary>
        /// When the insertion face normal tilts out of the horizontal plane, rotates both crossing
        /// points by that tilt about the beam's axis through their midpoint. Example: normal (0,
        /// 0.707, 0.707) and its plan projection (0, 0.707, 0) are 45° apart, so both points turn
        /// by 0.785 radians.
        /// </summary>
        private void RotatePointsOfIntersectionIfNormalOfPlaneIsRotated(Element beam, ref XYZ l0,
           ref XYZ l1, XYZ insertionFaceNormal)
        {
            XYZ insertionFaceNormalProjectedOnXYPlane = new XYZ(insertionFaceNormal.X, insertionFaceNormal.Y, 0);
            double angle = insertionFaceNormal.AngleTo(insertionFaceNormalProjectedOnXYPlane);

            // Tilts up to 0.0001 radians are treated as level and leave the points unchanged.
            if (angle > 0.0001)
            {
                // Rotating about the midpoint keeps the pair centred, so only their relative
                // direction changes.
                XYZ pointOfRotation = PointUtils.GetMiddlePoint(l0, l1);
                XYZ vector = BeamUtils.GetBeamLocationLineVector(beam);

                l0 = TransformUtils.GetPointRotated(l0, pointOfRotation, vector, angle);
                l1 = TransformUtils.GetPointRotated(l1, pointOfRotation, vector, angle);
            }
        }

        /// <summary>
        /// When the crossing is sloped sideways or has any height difference, a round opening takes
        /// its half width from Dim1, which makes its half width match its half height.
        /// </summary>
        private void DefineIfRoundOpeningShouldBeReplacedByRectangular(
            double horizontal_delta,
            double vertical_d, ref double object_width)
        {
            // Both spans are compared with 0.001, so a straight horizontal crossing keeps the
            // width from Dim2.
            if (horizontal_delta > 0.001 ||
                vertical_d > 0.001)
            {
                if (this.CurrentElementForm == OpeningShape.Round &&
                    this.CurrentElementForm == OpeningShape.Round)
                {
                    object_width = Dimentions.Dim1 / 2;
                }
            }
        }

        /// <summary>
        /// Writes sizes into the framing opening's family parameters and records them in
        /// InsertedDimentions; without an instance only the record is made. Round openings get a
        /// single D, rectangles get b and h, and the depth parameter gets the host thickness.
        /// </summary>
        private void SetOpeningDimmensionsInFraming(
            double object_width,
            double object_height,
            double vertical_d,
            double horizontal_delta,
            double hostThickness)
        {
            switch (CurrentElementForm)
            {
                case OpeningShape.Round:
                    if (this.oElement != null)
                    {
                        // Widens the half sizes by the slope spans, as GetWHRecalculated shows
                        // with numbers.
                        CommonForPROandSimple.GetWHRecalculated(object_width, object_height, horizontal_delta, vertical_d, hostThickness,
                           out double widthRecalculated, out double heightRecalculated);

                        Parameter parameter_D = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.D_ParameterName);
                        // D is set only if it exists and holds a double.
                        if (parameter_D != null && parameter_D.StorageType == StorageType.Double)
                        {
                            // A rectangular source in a round opening needs the diagonal. With
                            // widths 0.4 and 0.3 and CutOffset 0.05: sqrt(0.5² + 0.4²) − 0.1 =
                            // 0.6403 − 0.1 = 0.5403.
                            if (this.ElementForm == OpeningShape.Rectangle)
                            {
                                double dk = (Math.Sqrt(Math.Pow(widthRecalculated + this.CutOffset * 2, 2) +
                            Math.Pow(heightRecalculated + this.CutOffset * 2, 2))) - this.CutOffset * 2;

                                parameter_D.Set(dk);
                                if (InsertedDimentions == null)
                                    InsertedDimentions = new DimensionsInfo();
                                InsertedDimentions.Dim1 = dk;
                            }
                            else
                            {
                                // A round source takes the larger recalculated span, so the circle
                                // covers both directions.
                                double dk = (Math.Max(widthRecalculated, heightRecalculated));
                                parameter_D.Set(dk);
                                if (InsertedDimentions == null)
                                    InsertedDimentions = new DimensionsInfo();
                                InsertedDimentions.Dim1 = dk;
                            }
                        }
                    }
                    else
                    {
                        // No instance exists, as in a dummy calculation, so the expected diameter
                        // is computed from Dimentions and recorded without the slope widening.
                        double parameter = 0;

                        if (this.ElementForm == OpeningShape.Rectangle)
                        {
                            parameter = (Math.Sqrt(Math.Pow(this.Dimentions.Dim1 + this.CutOffset * 2, 2) +
                                Math.Pow(this.Dimentions.Dim2 + this.CutOffset * 2, 2))) - this.CutOffset * 2;
                        }
                        else
                        {
                            parameter = Dimentions.Dim1;
                        }

                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim1 = parameter;
                    }

                    break;
                case OpeningShape.Rectangle:
                    // A round source shown as a rectangle gets equal sides: the width is set to
                    // the height.
                    if (this.ElementForm == OpeningShape.Round)
                    {
                        object_width = object_height;
                    }

                    // Example: half width 0.25, horizontal_delta 0.4 and thickness 0.3 give a =
                    // 0.25 × 0.4 / 0.3 = 0.3333 and b = sqrt(0.0625 + 0.1111) = 0.4167.
                    double a = object_width * horizontal_delta / hostThickness;
                    double b = Math.Sqrt(Math.Pow(object_width, 2) + Math.Pow(a, 2));

                    double c = 0;
                    // Sideways widening scaled by the height run, in the same way as a for the
                    // width.
                    double d = object_height * vertical_d / hostThickness;

                    //If insertion down
                    if (vertical_d > 0.001)
                    {
                        c = Math.Sqrt(Math.Pow(object_height, 2) + Math.Pow(d, 2));
                    }
                    else
                    {
                        c = object_height;
                    }

                    if (this.oElement != null)
                    {
                        Parameter parameter_b = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.b_ParameterName);
                        if (parameter_b != null && parameter_b.StorageType == StorageType.Double)
                        {
                            double parameter = 0;
                            // Full width is two widened halves plus the sideways run. With the
                            // numbers above: 2 × 0.4167 + 0.4 = 1.2333.
                            parameter = (b * 2 + horizontal_delta);
                            parameter_b.Set(parameter);
                            if (InsertedDimentions == null)
                                InsertedDimentions = new DimensionsInfo();
                            // Dim2 holds the width, matching the b parameter checked by
                            // CheckDimenisons.
                            InsertedDimentions.Dim2 = parameter;
                        }
                    }
                    else
                    {
                        double parameter = (b * 2 + horizontal_delta);
                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim2 = parameter;
                    }

                    if (this.oElement != null)
                    {
                        Parameter parameter_h = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.h_ParameterName);
                        if (parameter_h != null)
                        {
                            if (parameter_h.StorageType == StorageType.Double)
                            {
                                double parameter = 0;
                                // Full height is two halves plus the height run. Example: half
                                // height 0.15 with no height run gives 0.3.
                                parameter = c * 2 + vertical_d;
                                parameter_h.Set(parameter);
                                if (InsertedDimentions == null)
                                    InsertedDimentions = new DimensionsInfo();
                                // Dim1 holds the height, matching the h parameter checked by
                                // CheckDimenisons.
                                InsertedDimentions.Dim1 = parameter;
                            }
                        }
                    }
                    else
                    {
                        double parameter = c * 2 + vertical_d;
                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim1 = parameter;
                    }



                    break;
            }


            // Depth is written only to a real instance; a dummy calculation leaves it out.
            if (this.oElement != null)
            {
                Parameter parameter_rd = ParameterUtils.GetMultiLanguageParameter(this.oElement, GlobalParametersOpenings.ParameterName_Depth);
                if (parameter_rd != null)
                {
                    parameter_rd.Set(hostThickness);
                }
            }
        }

        /// <summary>
        /// Inserts an opening into a floor, ceiling or roof at the centre of the cutter's crossing,
        /// aligns it with the slope, then sets the rotate and slope parameters. Any exception is
        /// swallowed, leaving oElement as it was set by then.
        /// </summary>
        private void AddOpeningInFloorCeilingRoof(UIApplication uiApp)
        {
            try
            {
                List<Face> faces = new List<Face>();
                List<XYZ> intPoints = new List<XYZ>();

                // faces and intPoints are filled by the two-stage search in
                // FindIntersectionPointAndFaces.
                FindIntersectionPointAndFaces(uiApp, ref faces, ref intPoints);

                // Needs an entry and an exit point; any other count inserts nothing.
                if (intPoints.Count == 2)
                {
                    // The normal comes from the first face whether it is planar or cylindrical;
                    // any other face leaves the zero vector.
                    PlanarFace face = faces[0] as PlanarFace;
                    XYZ normalToIntersectingFace = new XYZ(0, 0, 0);
                    CylindricalFace circularFace = null;

                    if (face == null)
                    {
                        circularFace = faces[0] as CylindricalFace;
                        if (circularFace != null)
                        {
                            normalToIntersectingFace = circularFace.ComputeNormal(new UV());
                        }
                    }

                    if (face != null)
                    {
                        normalToIntersectingFace = face.Normal;
                    }

                    // Midpoint of the two crossings, projected onto the first face when possible,
                    // so the instance sits on the surface.
                    XYZ point_temp = (intPoints[0] + intPoints[1]) / 2; // find the midpoint
                    XYZ projected = ProjectionUtils.GetPointProjected(faces[0], point_temp);
                    if (projected != null)
                    {
                        point_temp = projected;
                    }

                    // Helper may choose a different face and move point_temp onto it.
                    Face insertionFace = CommonForPROandSimple.GetPointAndFaceForRoofFloor(faces, intPoints, ref point_temp);

                    if (insertionFace != null)
                    {
                        // Only a planar chosen face overrides the normal from the first face.
                        if (insertionFace is PlanarFace)
                        {
                            normalToIntersectingFace = (insertionFace as PlanarFace).Normal;
                        }
                    }


                    FamilySymbol newFs =
                      CutDocumentManager.GetOpeningSymbolByOpeningShape(uiApp.ActiveUIDocument.Document, this.CurrentElementForm);

                    if (newFs != null)
                    {
                        // Dim1 and Dim2 are halved. half_of_a is passed as the width and half_of_b
                        // as the height, and the sizing method doubles them back.
                        double half_of_b = Dimentions.Dim1 / 2; // half of b
                        double half_of_a = Dimentions.Dim2 / 2; // half of a

                        // Stored before insertion so that it exists even if the insertion fails.
                        this.CalculatedInsertPoint = new XYZPoint(point_temp);

                        // Uphill direction on the face at the insertion point, used to turn the
                        // opening to follow the slope.
                        XYZ slopeUpVector2 = VectorUtils.GetSlopeVector(point_temp, normalToIntersectingFace);
                        // Passes zero as horizontal_delta, so floor and roof sizes get no slope
                        // widening.
                        AddOpeningInFloorCeilingRoof(
                            uiApp, point_temp, intPoints, newFs, faces, half_of_a, half_of_b, 0, insertionFace, slopeUpVector2);

                        // Runs after insertion because it reads and writes parameters of oElement.
                        ElementPair.SetRotateParameter(this, normalToIntersectingFace);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Places the opening on the chosen face, rotates it to follow the slope on a planar face,
        /// snaps it back to point, then sets its sizes.
        /// </summary>
        private void AddOpeningInFloorCeilingRoof(UIApplication uiApp,
            XYZ point, List<XYZ> intersectingPoints, FamilySymbol oFamilySymbol,
            List<Face> lFace, double object_width, double object_height, double horizontal_delta,
            Face neededFace = null, XYZ slopeUpVector = null)
        {
            XYZ useless = new XYZ(0, 0, 0);

            // Thickness is read up front because it is written into the depth parameter at the
            // end.
            double hostThickness = GetHostThickness(uiApp);

            // The chosen face's reference overrides the first face's when one was given.
            Reference faceReference = lFace[0].Reference;
            if (neededFace != null)
            {
                faceReference = neededFace.Reference;
            }

            if (faceReference == null)
            {
                // The Face overload is used when there is no reference to place on.
                oElement = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(
                       lFace[0], point, useless, oFamilySymbol);
            }
            else
            {
                XYZ selectedFaceNormal = XYZ.Zero;
                try
                {
                    // If neededFace is null or not planar the cast gives null, the access throws
                    // and the normal stays zero.
                    selectedFaceNormal = (neededFace as PlanarFace).Normal;
                }
                catch
                {
                }

                oElement = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(
                       faceReference, point, useless, oFamilySymbol);

                // Regenerated so that FacingOrientation reflects the new instance before the angle
                // is measured.
                uiApp.ActiveUIDocument.Document.RegenerateDocument();

                try
                {
                    // Rotation needs a planar chosen face and a slope vector; otherwise the
                    // default orientation is kept.
                    if (neededFace != null && neededFace is PlanarFace && slopeUpVector != null)
                    {
                        uiApp.ActiveUIDocument.Document.RegenerateDocument();

                        // Unbound line through the insertion point along the face normal, used as
                        // the rotation axis.
                        Line insNormalLine2 = LineUtils.NewLineUnbound(point, selectedFaceNormal);

                        // Angle measured in the face plane from the current facing to the uphill
                        // direction, so the rotation about the normal lines them up.
                        double angle = (oElement as FamilyInstance).FacingOrientation.AngleOnPlaneTo(slopeUpVector, selectedFaceNormal);

                        ElementTransformUtils.RotateElement(uiApp.ActiveUIDocument.Document, oElement.Id, insNormalLine2, angle);
                    }
                }
                catch
                {
                }
            }

            uiApp.ActiveUIDocument.Document.RegenerateDocument();
            //Cannot move element in linked document
            if ((oElement as FamilyInstance).Location != null && (oElement as FamilyInstance).Location is LocationPoint)
            {
                XYZ itemPoint = ((oElement as FamilyInstance).Location as LocationPoint).Point;
                // Face placement can shift the point; any drift over 0.001 is moved back so the
                // opening sits exactly at point.
                if (itemPoint.DistanceTo(point) > 0.001)
                {
                    XYZ vector = point - itemPoint;
                    ElementTransformUtils.MoveElement(uiApp.ActiveUIDocument.Document, oElement.Id, vector);
                }
            }

            // Sizes are applied last, after position and rotation are settled.
            SetOpeningDimmensionsAndParametersInFloorCeilingRoof(object_width, object_height, horizontal_delta, hostThickness);
        }

        /// <summary>
        /// Writes floor, ceiling and roof opening sizes and records them in InsertedDimentions.
        /// Example for a rectangle with Dim1 0.3, Dim2 0.5 and delta 0: the halves 0.25 and 0.15
        /// double back to b 0.5 and h 0.3.
        /// </summary>
        private void SetOpeningDimmensionsAndParametersInFloorCeilingRoof(
            double object_width, double object_height, double horizontal_delta, double hostThicness)
        {
            switch (CurrentElementForm)
            {
                case OpeningShape.Round:
                    // D is written only when present and a double; otherwise nothing is recorded
                    // for a round opening.
                    Parameter parameter_D = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.D_ParameterName);
                    if (parameter_D != null && parameter_D.StorageType == StorageType.Double)
                    {
                        double parameter = 0;
                        if (this.ElementForm == OpeningShape.Rectangle)
                        {
                            // Rectangular source in a round opening: the diagonal grown by the cut
                            // offset on both sides, minus twice the offset, so the circle encloses
                            // the corners.
                            parameter = (Math.Sqrt(Math.Pow(this.Dimentions.Dim1 + this.CutOffset * 2, 2) +
                                Math.Pow(this.Dimentions.Dim2 + this.CutOffset * 2, 2))) - this.CutOffset * 2;
                        }
                        else
                        {
                            // A round source keeps its diameter Dim1 unchanged.
                            parameter = Dimentions.Dim1;
                        }

                        parameter_D.Set(parameter);
                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim1 = parameter;
                    }
                    break;
                case OpeningShape.Rectangle:
                    // A round source drawn as a rectangle becomes a square of its diameter.
                    if (this.ElementForm == OpeningShape.Round)
                    {
                        object_width = object_height;
                    }

                    Parameter parameter_b = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.b_ParameterName);
                    // Read-only parameters are skipped instead of throwing, and nothing is
                    // recorded for them.
                    if (parameter_b != null && parameter_b.StorageType == StorageType.Double && !parameter_b.IsReadOnly)
                    {
                        double parameter = 0;
                        parameter = (object_width * 2 + horizontal_delta);
                        parameter_b.Set(parameter);
                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim2 = parameter;
                    }

                    Parameter parameter_h = ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.h_ParameterName);
                    if (parameter_h != null && parameter_h.StorageType == StorageType.Double && !parameter_h.IsReadOnly)
                    {
                        double parameter = 0;
                        // The height also adds horizontal_delta, which is zero on the floor path.
                        parameter = object_height * 2 + horizontal_delta;
                        parameter_h.Set(parameter);
                        if (InsertedDimentions == null)
                            InsertedDimentions = new DimensionsInfo();
                        InsertedDimentions.Dim1 = parameter;
                    }

                    break;
            }

            // The depth parameter is looked up by a name that may be localized, through
            // GetMultiLanguageParameter.
            Parameter parameter_rd = ParameterUtils.GetMultiLanguageParameter(
                this.oElement, GlobalParametersOpenings.ParameterName_Depth);

            if (parameter_rd != null)
            {
                // The depth parameter receives the thickness from GetHostThickness. For roofs that
                // value is taken from the roof thickness parameter.
                parameter_rd.Set(hostThicness);
            }
        }

        /// <summary>
        /// Set rotate parameter of family.
        /// </summary>
        /// <param name="oElementPair">A pair of host and cutting elements.</param>
        /// <param name="faceNormal">A face normal to get slope.</param>
        public static void SetRotateParameter(ElementPair oElementPair, XYZ faceNormal)
        {
            // Returns at once when there is no pair or no inserted opening to set parameters on.
            if (oElementPair == null ||
                oElementPair.oElement == null)
            {
                return;
            }

            try
            {
                // The slope parameter is written first, and its value decides which rotation rule
                // applies.
                double slope = SetSlope(oElementPair.oElement, faceNormal);

                // On a sloped face the rotate parameter is computed; on a level face the instance
                // itself is rotated instead.
                if (!DoubleUtilities.IsDoublesEqual(slope, 0))
                {
                    // Stored width and height vectors take priority over anything read from the
                    // cutter.
                    if (oElementPair.WidthVector != null &&
                        oElementPair.HeightVector != null)
                    {
                        try
                        {
                            double rotate = 0;

                            // Angle between the stored width direction and the family instance's
                            // frame.
                            rotate = CommonForPROandSimple.GetFamilyRotateAngle(
                                oElementPair.WidthVector.GetXYZ(), oElementPair.oElement as FamilyInstance);

                            ParameterUtils.SetParameterValue(oElementPair.oElement, Constants.ParameterName_Rotate, rotate);
                        }
                        catch
                        {

                        }
                    }
                    else if (oElementPair.CuttingElement.oElement != null &&
                     oElementPair.CuttingElement.oElement is MEPCurve)
                    {

                        MEPCurve pipe = oElementPair.CuttingElement.oElement as MEPCurve;

                        ZenneNia.Extentions.InsertElements.InsertElements.MepCurveWHVectors WHVectorsOfMepCurye
                            = ZenneNia.Extentions.InsertElements.InsertElements.MepCurveWidthHeightVectors.GetMepCurveWHVectors(pipe);

                        // Cutters whose vectors cannot be worked out get no rotate value.
                        if (WHVectorsOfMepCurye != null)
                        {
                            var rotate = CommonForPROandSimple.GetFamilyRotateAngle(
                                WHVectorsOfMepCurye, oElementPair.oElement as FamilyInstance);
                            ParameterUtils.SetParameterValue(oElementPair.oElement, Constants.ParameterName_Rotate, rotate);
                        }
                    }
                }
                else
                {
                    // Level face: the instance is turned in the model to line up with the stored
                    // vectors.
                    CorrectRotationForOpeningIfNeeded(oElementPair);
                }
                // Regenerated so the parameter writes and rotation show in the geometry.
                oElementPair.oElement.Document.Regenerate();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Turns the instance about its own face axis until its hand direction lines up with
        /// WidthVector, or, if that is missing, its facing with HeightVector.
        /// </summary>
        public static void CorrectRotationForOpeningIfNeeded(ElementPair oElementPair)
        {
            try
            {
                // Nothing to line up with when both vectors are missing.
                if (oElementPair.WidthVector != null ||
                    oElementPair.HeightVector != null)
                {
                    var fi = oElementPair.oElement as FamilyInstance;
                    var location = (fi.Location as LocationPoint).Point;
                    var Handorientation = fi.HandOrientation;
                    var FacingOrientation = fi.FacingOrientation;
                    // Facing crossed with hand gives the instance's face axis, which is the axis
                    // the rotation turns about.
                    var axis = FacingOrientation.CrossProduct(Handorientation);
                    // Second point 3 units along the axis, so a bound rotation line can be built.
                    var pnt2 = axis * 3 + location;
                    double rotAngle = 0;
                    bool isSetAngle = false;
                    if (oElementPair.WidthVector != null)
                    {
                        // AngleOnPlaneTo measures from 0 up to 2π about the axis, so the rotation
                        // below is always in the positive sense.
                        rotAngle = Handorientation.AngleOnPlaneTo(oElementPair.WidthVector.GetXYZ().Normalize(), axis);
                        isSetAngle = true;
                    }
                    else if (oElementPair.HeightVector != null)
                    {
                        rotAngle = FacingOrientation.AngleOnPlaneTo(oElementPair.HeightVector.GetXYZ().Normalize(), axis);
                        isSetAngle = true;
                    }
                    // Angles of 0.0001 radians or less are treated as already aligned.
                    if (isSetAngle && rotAngle > 0.0001)
                    {
                        // The line runs along the same axis used for the angle, so the rotation
                        // sense matches the measured angle.
                        var line = LineUtils.NewLineBound(location, pnt2);
                        ElementTransformUtils.RotateElement(fi.Document, fi.Id, line, rotAngle);
                        fi.Document.Regenerate();
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Set to family slope parameter.
        /// </summary>
        /// <param name="element">Opening element which should be modified.</param>
        /// <param name="faceNormal">Normal of face.</param>
        /// <returns>Calculated slope.</returns>
        public static double SetSlope(Autodesk.Revit.DB.Element element, XYZ faceNormal)
        {
            // Slope is the angle between the face normal and world Z. Example: a normal tilted 30°
            // from vertical gives 0.5236 radians, and a level face gives 0.
            double slope = faceNormal.AngleTo(Autodesk.Revit.DB.XYZ.BasisZ);
            slope = Math.Abs(slope);
            // AngleTo lies between 0 and π, so this maps only π, a normal pointing straight down,
            // to 0, treating it as level.
            slope = slope % Math.PI;
            ParameterUtils.SetParameterValue(element, Constants.ParameterName_Slope, slope);

            // Returned so that SetRotateParameter can choose its rotation rule.
            return slope;
        }

        /// <summary>
        /// Inserts a wall opening at the midpoint of the cutter's crossing and sizes it for the
        /// slope. Nothing is inserted unless exactly two crossing points are found.
        /// </summary>
        private void AddOpeningInWall(UIApplication uiApp)
        {
            List<Face> intFaces = new List<Face>();
            List<XYZ> intPoints = new List<XYZ>();
            FindIntersectionPointAndFaces(uiApp, ref intFaces, ref intPoints);

            if (intPoints.Count == 2)
            {
                // The wall thickness scales the slope widening and becomes the opening depth.
                double hostThickness = GetHostThickness(uiApp);

                // Half sizes, as in the other sizing paths.
                double object_height = Dimentions.Dim1 / 2; // half of a
                double object_width = Dimentions.Dim2 / 2; // half of b
                // A round opening uses its diameter for both halves.
                if (this.CurrentElementForm == OpeningShape.Round)
                {
                    object_width = Dimentions.Dim1 / 2;
                }

                // The centre of the crossing inside the wall is the insertion point.
                XYZ point_temp = (intPoints[0] + intPoints[1]) / 2; // find the midpoint
                double distPipe = intPoints[0].DistanceTo(intPoints[1]);

                XYZ xy1 = new XYZ(intPoints[0].X, intPoints[0].Y, 0);
                XYZ xy2 = new XYZ(intPoints[1].X, intPoints[1].Y, 0);
                // Plan length of the crossing.
                double horizontal_d = xy1.DistanceTo(xy2);

                xy1 = new XYZ(0, 0, intPoints[0].Z);
                xy2 = new XYZ(0, 0, intPoints[1].Z);
                // Height difference between the two ends of the crossing.
                double vertical_d = xy1.DistanceTo(xy2);

                double horizontal_delta = 0;
                // Sideways run only for a crossing longer in plan than the wall is thick. Example:
                // 0.5 through 0.3 gives 0.4.
                if (horizontal_d - hostThickness > 0.001)
                {
                    horizontal_delta = Math.Sqrt(Math.Pow(horizontal_d, 2) - Math.Pow(hostThickness, 2));
                }

                FamilySymbol newFs =
                       CutDocumentManager.GetOpeningSymbolByOpeningShape(uiApp.ActiveUIDocument.Document, this.CurrentElementForm);

                // No family type for the current shape means no opening can be made.
                if (newFs == null)
                {
                    return;
                }

                // Recorded before insertion so that it stays available if the insertion fails.
                this.CalculatedInsertPoint = new XYZPoint(point_temp);

                XYZ useless = new XYZ(0, 0, 0);
                try
                {
                    // Placed on the first crossing face with a zero reference direction. A failure
                    // is caught and leaves oElement null.
                    oElement = uiApp.ActiveUIDocument.Document.Create.NewFamilyInstance(
                       intFaces[0], point_temp, useless, newFs);
                }
                catch
                {
                    oElement = null;
                }
                if (oElement != null)
                {
                    // Regenerated so the new instance's parameters can be read and set.
                    DocumentRefreshUtils.RegenerateDocument(uiApp);

                    this.SetOpeningDimmensionsAndParametersInWall((oElement as FamilyInstance),
                       object_width, object_height, horizontal_delta, vertical_d, hostThickness);
                }
            }
        }

        /// <summary>
        /// Writes wall opening sizes and depth into the family instance and records them in
        /// InsertedDimentions. The whole body is in a try, so a failure stops the remaining writes.
        /// </summary>
        public void SetOpeningDimmensionsAndParametersInWall(FamilyInstance oFamilyInstance,
                double object_width,
                double object_height,
                double horizontal_delta,
                double vertical_d,
                double hostThickness)
        {
            try
            {
                switch (this.CurrentElementForm)
                {
                    case OpeningShape.Round:
                        //.Set dimensions for round family.
                        Parameter parameter_D = ParameterUtils.GetParameter(oFamilyInstance, GlobalParametersOpenings.D_ParameterName);
                        if (parameter_D != null && parameter_D.StorageType == StorageType.Double)
                        {
                            double DlRevitUnitsWithSlopeAndOffset;
                            if (this.ElementForm == OpeningShape.Rectangle)
                            {
                                // The recalculated width and height already include the slope
                                // spans; see GetWHRecalculated.
                                GetWHRecalculated(object_width, object_height, horizontal_delta, vertical_d, hostThickness,
                                    out double widthRecalculated, out double heightRecalculated);

                                // Rectangular source in a round opening: the diagonal with the cut
                                // offset, minus twice the offset, so the corners fit inside.
                                DlRevitUnitsWithSlopeAndOffset = (Math.Sqrt(Math.Pow(widthRecalculated + this.CutOffset * 2, 2) +
                                    Math.Pow(heightRecalculated + this.CutOffset * 2, 2))) - this.CutOffset * 2;
                            }
                            else
                            {
                                GetWHRecalculated(object_width, object_height, horizontal_delta, vertical_d, hostThickness,
                                  out double widthRecalculated, out double heightRecalculated);

                                // A round source takes the larger span, so the circle covers both
                                // slope directions.
                                DlRevitUnitsWithSlopeAndOffset = Math.Max(widthRecalculated, heightRecalculated);
                            }

                            parameter_D.Set(DlRevitUnitsWithSlopeAndOffset);
                            if (InsertedDimentions == null)
                                InsertedDimentions = new DimensionsInfo();
                            InsertedDimentions.Dim1 = DlRevitUnitsWithSlopeAndOffset;
                        }
                        break;
                    case OpeningShape.Rectangle:
                        //.Set dimensions for rectangular family.
                        if (this.ElementForm == OpeningShape.Round)
                        {
                            //.If element form in PR settings changed, opening shape empty, use default rule.
                            object_width = object_height;
                        }

                        // Sideways widening, equal to the half width times the plan run over the
                        // thickness.
                        double a = object_width * horizontal_delta / hostThickness;
                        double b = Math.Sqrt(Math.Pow(object_width, 2) + Math.Pow(a, 2));

                        double c = 0;
                        double d = object_height * vertical_d / hostThickness;
                        // On this path the height widening starts above 0.01, while the framing
                        // path uses 0.001.
                        if (vertical_d > 0.01)
                        {
                            c = Math.Sqrt(Math.Pow(object_height, 2) + Math.Pow(d, 2));
                        }
                        else
                        {
                            c = object_height;
                        }

                        //.Set width parameter.
                        Parameter parameter_b = ParameterUtils.GetParameter(oFamilyInstance, GlobalParametersOpenings.b_ParameterName);
                        if (parameter_b != null && parameter_b.StorageType == StorageType.Double)
                        {
                            double parameter = 0;
                            // Two widened halves plus the sideways run give the full width,
                            // recorded as Dim2.
                            parameter = (b * 2 + horizontal_delta);
                            parameter_b.Set(parameter);
                            if (InsertedDimentions == null)
                                InsertedDimentions = new DimensionsInfo();
                            InsertedDimentions.Dim2 = parameter;
                        }

                        //.Set height parameter.
                        Parameter parameter_h1 = ParameterUtils.GetParameter(oFamilyInstance, GlobalParametersOpenings.h_ParameterName);
                        if (parameter_h1 != null)
                        {
                            double parameter1 = 0;
                            if (parameter_h1.StorageType == StorageType.Double)
                            {
                                // Two widened halves plus the height run give the full height,
                                // recorded as Dim1.
                                parameter1 = (c * 2 + vertical_d);
                                parameter_h1.Set(parameter1);
                                if (InsertedDimentions == null)
                                    InsertedDimentions = new DimensionsInfo();
                                InsertedDimentions.Dim1 = parameter1;
                            }
                        }
                        break;
                }

                //.Set depth parameter.
                Parameter parameter_rd = ParameterUtils.GetMultiLanguageParameter(oFamilyInstance, GlobalParametersOpenings.ParameterName_Depth);
                if (parameter_rd != null)
                {
                    parameter_rd.Set(hostThickness);
                }
            }
            catch { }
        }

        /// <summary>
        /// Grows half sizes for a sloped crossing into full sizes. Example: width 0.5, height 0.5,
        /// horizontal_delta 0.3, vertical_delta 0 and thickness 0.3 give a = 0.5, b = 0.7071, c =
        /// 0.5, so the results are 1.7142 and 1.0.
        /// </summary>
        public static void GetWHRecalculated(
            double width,
            double height,
            double horizontal_delta,
            double vertical_delta,
            double hostThickness,
            out double widthRecalculated,
            out double heightRecalculated)
        {
            // A zero hostThickness makes a infinite or NaN, and that carries into the outputs.
            double a = width * horizontal_delta / hostThickness;
            double b = Math.Sqrt(Math.Pow(width, 2) + Math.Pow(a, 2));

            double c = 0;
            double d = height * vertical_delta / hostThickness;
            // Height differences of 0.01 or less count as level, so c is just the half height.
            if (vertical_delta > 0.01)
            {
                c = Math.Sqrt(Math.Pow(height, 2) + Math.Pow(d, 2));
            }
            else
            {
                c = height;
            }

            // Each full size is two widened halves plus the run in that direction.
            widthRecalculated = (b * 2 + horizontal_delta);
            heightRecalculated = (c * 2 + vertical_delta);
        }

        /// <summary>
        /// Returns the host thickness in internal units. Walls, ceilings and floors add up their
        /// compound layer widths; structural foundations and roofs overwrite the total with their
        /// own value. Example: wall layers 0.05, 0.3 and 0.05 give 0.4.
        /// </summary>
        private double GetHostThickness(UIApplication uiApp)
        {
            double hostThickness = 0;
            // A wall's thickness is the sum of its compound layer widths. GetCompoundStructure may
            // return null for some wall kinds, which leaves the thickness at 0.
            if (this.HostElement.oElement is Wall && (this.HostElement.oElement as Wall).WallType.GetCompoundStructure() != null)
            {
                Wall wall = this.HostElement.oElement as Wall;
                foreach (CompoundStructureLayer layer in wall.WallType.GetCompoundStructure().GetLayers())
                {
                    if (layer != null)
                    {
                        hostThickness += layer.Width;
                    }
                }
            }


            // Ceilings read their layers through the element type, which is resolved from the
            // active document.
            if (this.HostElement.oElement != null &&
                this.HostElement.oElement.Category.Id.IntegerValue ==
                (int)BuiltInCategory.OST_Ceilings)
            {
                Element eType = this.HostElement.oElement;
                if (eType != null)
                {
                    ElementId elementType = eType.GetTypeId();
                    if (elementType != null)
                    {
                        // The hard cast throws if the id resolves to something that is not an
                        // ElementType; that exception reaches the caller.
                        ElementType oType = (ElementType)CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, elementType);
                        if (oType != null)
                        {
                            if (oType is HostObjAttributes)
                            {
                                var oFloor = oType as HostObjAttributes;
                                if (oFloor != null && oFloor.GetCompoundStructure() != null &&
                                    oFloor.GetCompoundStructure().GetLayers() != null)
                                {
                                    foreach (CompoundStructureLayer layer in oFloor.GetCompoundStructure().GetLayers())
                                    {
                                        if (layer != null)
                                        {
                                            hostThickness += layer.Width;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Floors read their layers through FloorType. Unlike the wall loop, each layer here is
            // used without a null check.
            if (this.HostElement.oElement != null &&
                this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors)
            {
                Floor oFloor = this.HostElement.oElement as Floor;

                if (oFloor != null && oFloor.FloorType != null && oFloor.FloorType.GetCompoundStructure() != null &&
                    oFloor.FloorType.GetCompoundStructure().GetLayers() != null)
                {
                    foreach (CompoundStructureLayer layer in oFloor.FloorType.GetCompoundStructure().GetLayers())
                    {
                        hostThickness += layer.Width;
                    }
                }
            }

            // Foundations replace any earlier total with GetFloorThickness; a failure keeps the
            // earlier value.
            if (this.HostElement.oElement != null &&
                this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation)
            {
                try
                {
                    hostThickness = TelveTor.ElementUtils.FloorUtils.GetFloorThickness(
                        this.HostElement.oElement as Autodesk.Revit.DB.Floor);
                }
                catch
                {
                }
            }

            // Roofs replace the total with the built-in roof thickness parameter.
            if (this.HostElement.oElement != null &&
                this.HostElement.oElement is Autodesk.Revit.DB.RoofBase)
            {
                hostThickness =
                    ParameterUtils.GetParameterValueAsDoubleNotNullable(this.HostElement.oElement,
                        BuiltInParameter.ROOF_ATTR_THICKNESS_PARAM);
            }

            return hostThickness;
        }

        /// <summary>
        /// Finds where the cutter's line crosses the host and which faces it crosses. A second
        /// method is tried when the first yields fewer than two points.
        /// </summary>
        private void FindIntersectionPointAndFaces(UIApplication uiApp, ref List<Face> intersectingFaces, ref List<XYZ> intersectionPoints)
        {
            Line globalCoordinateLine = this.CuttingElement.LocationLine.GetGeometryLine(uiApp);

            intersectionPoints = IntersectionUtils.FindIntersectionsMethod(globalCoordinateLine, this.HostElement.oElement,
                ref intersectingFaces, uiApp);

            // Null, zero or one point all count as no result.
            if (intersectionPoints == null ||
                (intersectionPoints != null && (intersectionPoints.Count == 0 || intersectionPoints.Count == 1)))
            {
                //If no result - try snother method.
                CommonForPROandSimple.FindOpeningInsertionData(HostElement.oElement, ref intersectingFaces, globalCoordinateLine, ref intersectionPoints);
            }
        }

        /// <summary>
        /// Moves the framing opening by transitionVector, then lines up a rectangular one with the
        /// stored vectors.
        /// </summary>
        private void CorrectOpeningsPossition(UIApplication uiApp, XYZ transitionVector)
        {
            this.CorrectInsertionPositionByTransitionVector(uiApp, this.oElement.Id, transitionVector);

            if (this.CurrentElementForm == OpeningShape.Rectangle)
            {
                //Correct opening rotation to parallel to wall.
                CorrectRotationForOpeningIfNeeded(this);
            }
        }

        /// <summary>
        /// Moves only when a vector exists but always regenerates, so the position is current for
        /// the rotation that follows.
        /// </summary>
        private void CorrectInsertionPositionByTransitionVector(UIApplication uiApp, ElementId openingId, XYZ transitionVector)
        {
            if (transitionVector != null)
            {
                ElementTransformUtils.MoveElement(uiApp.ActiveUIDocument.Document, openingId, transitionVector);
            }
            uiApp.ActiveUIDocument.Document.Regenerate();
        }

        /// <summary>
        /// Refreshes PairStateType for the general insert and update path.
        /// </summary>
        public void FindChanges(CutDocumentManager docManager, bool revision)
        {
            if (docManager == null)
                return;

            // A pair without an inserted opening is always scheduled for insertion.
            if (oElement == null)
            {
                this.PairStateType = ElementChangeType.Add;
                return;
            }

            this.PairStateType = this.DefineChange(docManager, revision);
        }

        //Define chnages for element which data is saved in XML (if element is not null) or for ne created pair between points .
        public ElementChangeType DefineChange(CutDocumentManager docManager, bool revision)
        {
            ElementChangeType pairChange = ElementChangeType.None;
            try
            {
                if (this.oElement != null)
                {
                    // In a revision run a missing cutter whose file is the current project means
                    // it was removed here, so the opening is to be deleted.
                    if (revision && this.CuttingElement.oElement == null)
                    {
                        //Delet if opening was changed in current session and delete button was pressed.
                        if (!String.IsNullOrWhiteSpace(docManager.CurrentProjectFileName) &&
                                docManager.CurrentProjectFileName.ToLower() == this.CuttingElement.RvtFileName.ToLower())
                        {
                            pairChange = ElementChangeType.Delete;
                            return pairChange;
                        }
                    }

                    double newCutOffset = 0;
                    double newAdditionalCutTopOffset = 0;
                    double newAdditionalCutBottomOffset = 0;
                    // Every check runs before the ranking, and their read-back values are
                    // discarded here.
                    ElementChangeType cutOffsetChange = this.CheckForCutOffset(
                        ref newCutOffset, ref newAdditionalCutTopOffset, ref newAdditionalCutBottomOffset);

                    double newWidthOrInnerDiameter = 0;
                    double newHeightOrOuterDiameter = 0;
                    double newInsulationThickness = 0;
                    ElementChangeType dimensionChange = this.CheckDimenisons(
                        ref newWidthOrInnerDiameter, ref newHeightOrOuterDiameter, ref newInsulationThickness);

                    XYZ newLocationPoint = new XYZ();
                    ElementChangeType positionChange = this.CheckPosition(ref newLocationPoint);

                    ElementInfoCS newHostData = null;
                    ElementChangeType hostChange = this.CheckHost(
                        ref newHostData);

                    OpeningShape openingShape = this.CurrentElementForm;
                    ElementChangeType formChange = this.CheckForm(ref openingShape);

                    // With no differences the result stays None.
                    if (cutOffsetChange != ElementChangeType.None ||
                        dimensionChange != ElementChangeType.None ||
                        positionChange != ElementChangeType.None ||
                        hostChange != ElementChangeType.None ||
                        formChange != ElementChangeType.None)
                    {
                        //Check if Change dimension and position exists
                        if (dimensionChange != ElementChangeType.None)
                        {
                            if (positionChange != ElementChangeType.None)
                            {
                                // Size and position changes together are reported as one combined
                                // state.
                                pairChange = ElementChangeType.ChangePositionSize;
                            }
                            else
                            {
                                pairChange = ElementChangeType.ChangeDimension;
                            }
                        }
                        if (pairChange == ElementChangeType.None)
                        {
                            // Check if Change position
                            if (positionChange != ElementChangeType.None)
                            {
                                // Position alone ranks above host, form and offset changes.
                                pairChange = ElementChangeType.ChangePosition;
                            }
                            if (pairChange == ElementChangeType.None)
                            {
                                // Check if Change host
                                if (hostChange != ElementChangeType.None)
                                {
                                    // Host change ranks after position.
                                    pairChange = ElementChangeType.ChangeHost;
                                }

                                if (pairChange == ElementChangeType.None)
                                {
                                    //Check if chnage dimensions
                                    if (dimensionChange != ElementChangeType.None)
                                    {
                                        pairChange = ElementChangeType.ChangeDimension;
                                    }
                                    if (pairChange == ElementChangeType.None)
                                    {
                                        //Check if change form
                                        if (formChange != ElementChangeType.None)
                                        {
                                            // Form change is checked once the size, position and
                                            // host are unchanged.
                                            pairChange = ElementChangeType.ChangeForm;
                                        }

                                        if (pairChange == ElementChangeType.None)
                                        {
                                            //Check if change form
                                            if (formChange != ElementChangeType.None)
                                            {
                                                pairChange = ElementChangeType.ChangeForm;
                                            }
                                            if (pairChange == ElementChangeType.None)
                                            {
                                                //Check if chnage cut offset
                                                if (cutOffsetChange != ElementChangeType.None)
                                                {
                                                    // Cut offsets rank lowest, so they are reported only
                                                    // when nothing else changed.
                                                    pairChange = ElementChangeType.ChangeCutOffset;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch { }
            // None also results when oElement is null or a check throws.
            return pairChange;
        }

        /// <summary>
        /// Check if pair created in current session has cut offset value different from the value on already inserted opening.
        /// </summary>
        public ElementChangeType CheckForCutOffset(
            ref double newCutOffset,
            ref double newCutAdditionalTopOffset,
            ref double newCutAdditionalBottomOffset)
        {
            // Compares the opening's cut offset, then its additional top offset, then its
            // additional bottom offset with the stored values. The first difference ends the
            // search. Example: stored CutOffset 0.05 and parameter 0.08 gives ChangeCutOffset, and
            // the top and bottom values are not read.
            ElementChangeType result = ElementChangeType.None;

            try
            {
                if (this.oElement != null)
                {
                    Parameter parameter_cutOffset =
                       ParameterUtils.GetMultiLanguageParameter(oElement, GlobalParametersOpenings.ParameterName_CutOffset);

                    // A parameter that is missing or not a double is skipped and counts as
                    // unchanged.
                    if (parameter_cutOffset != null && parameter_cutOffset.StorageType == StorageType.Double)
                    {
                        newCutOffset = ParameterUtils.GetParameterValueAsDoubleNotNullable(parameter_cutOffset);
                        // Compared with a tolerance, so rounding in the stored value does not
                        // count as a change.
                        if (!DoubleUtilities.IsDoublesEqual(this.CutOffset, newCutOffset))
                        {
                            result = ElementChangeType.ChangeCutOffset;
                        }
                    }

                    if (result == ElementChangeType.None)
                    {
                        parameter_cutOffset =
                       ParameterUtils.GetMultiLanguageParameter(oElement, GlobalParametersOpenings.ParameterName_Additional_Top_Cut_Offset);

                        if (parameter_cutOffset != null && parameter_cutOffset.StorageType == StorageType.Double)
                        {
                            newCutAdditionalTopOffset = ParameterUtils.GetParameterValueAsDoubleNotNullable(parameter_cutOffset);
                            if (!DoubleUtilities.IsDoublesEqual(this.AdditionalTopCutOffset, newCutAdditionalTopOffset))
                            {
                                result = ElementChangeType.ChangeCutOffset;
                            }
                        }
                    }

                    if (result == ElementChangeType.None)
                    {
                        parameter_cutOffset =
                        ParameterUtils.GetMultiLanguageParameter(oElement, GlobalParametersOpenings.ParameterName_Additional_Bottom_Cut_Offset);

                        if (parameter_cutOffset != null && parameter_cutOffset.StorageType == StorageType.Double)
                        {
                            newCutAdditionalBottomOffset = ParameterUtils.GetParameterValueAsDoubleNotNullable(parameter_cutOffset);
                            if (!DoubleUtilities.IsDoublesEqual(this.AdditionalBottomCutOffset, newCutAdditionalBottomOffset))
                            {
                                result = ElementChangeType.ChangeCutOffset;
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Check if pair created in current session has inerted dimensions different from the values on already inserted opening.
        /// </summary>
        /// <param name="newWidthOrInnerDiameter">New inner diameter or width.</param>
        /// <param name="newHeightOrOuterDiameter">New outer diameter or height.</param>
        /// <param name="newInsulationThickness">New insulation thickness.</param>
        /// <returns>Type of change.</returns>
        public ElementChangeType CheckDimenisons(
            ref double newWidthOrInnerDiameter,
            ref double newHeightOrOuterDiameter,
            ref double newInsulationThickness)
        {
            // Reads the opening's size parameters and the cutter's insulation thickness. A
            // difference from InsertedDimentions, or from the stored insulation, gives
            // ChangeDimension.
            ElementChangeType result = ElementChangeType.None;

            try
            {
                if (this.oElement != null)
                {
                    // Rectangles compare b with Dim2 and h with Dim1, the same mapping the sizing
                    // methods write.
                    if (this.CurrentElementForm == OpeningShape.Rectangle)
                    {
                        Parameter paramWidth =
                           ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.b_ParameterName);

                        Parameter paramHeight =
                            ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.h_ParameterName);

                        if (paramWidth != null && paramWidth.StorageType == StorageType.Double)
                        {
                            newWidthOrInnerDiameter = ParameterUtils.GetParameterValueAsDoubleNotNullable(paramWidth);
                        }
                        if (paramHeight != null && paramHeight.StorageType == StorageType.Double)
                        {
                            newHeightOrOuterDiameter = ParameterUtils.GetParameterValueAsDoubleNotNullable(paramHeight);
                        }

                        // An unreadable parameter leaves 0 for the comparison. A null
                        // InsertedDimentions throws, and the catch returns None.
                        if (!DoubleUtilities.IsDoublesEqual(newWidthOrInnerDiameter, this.InsertedDimentions.Dim2) ||
                            !DoubleUtilities.IsDoublesEqual(newHeightOrOuterDiameter, this.InsertedDimentions.Dim1))
                        {
                            result = ElementChangeType.ChangeDimension;
                        }
                    }
                    else if (this.CurrentElementForm == OpeningShape.Round)
                    {
                        // Round openings compare only D with Dim1.
                        Parameter paramOuterDiameter =
                            ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.D_ParameterName);

                        if (paramOuterDiameter != null && paramOuterDiameter.StorageType == StorageType.Double)
                        {
                            newHeightOrOuterDiameter = ParameterUtils.GetParameterValueAsDoubleNotNullable(paramOuterDiameter);
                        }

                        if (!DoubleUtilities.IsDoublesEqual(newHeightOrOuterDiameter, this.InsertedDimentions.Dim1))
                        {
                            result = ElementChangeType.ChangeDimension;
                        }
                    }
                }

                // Insulation is checked only when the size already matched, so one ChangeDimension
                // covers both cases.
                if (result == ElementChangeType.None && this.CuttingElement.oElement != null)
                {
                    Parameter paramInsulThicknes =
                        ParameterUtils.GetParameter(this.CuttingElement.oElement, BuiltInParameter.RBS_REFERENCE_INSULATION_THICKNESS);

                    if (paramInsulThicknes != null && paramInsulThicknes.StorageType == StorageType.Double)
                    {
                        newInsulationThickness = ParameterUtils.GetParameterValueAsDoubleNotNullable(paramInsulThicknes);

                        // A changed insulation thickness changes the size the opening needs, so it
                        // is reported as a dimension change.
                        if (!DoubleUtilities.IsDoublesEqual(newInsulationThickness, this.CuttingElement.InsulationThickness))
                        {
                            result = ElementChangeType.ChangeDimension;
                        }
                    }
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Check if pair created in current session has inerted position different from the position on already inserted opening.
        /// </summary>
        /// <param name="newLocationPoint">Current location point of the opening.</param>
        public ElementChangeType CheckPosition(ref XYZ newLocationPoint)
        {
            // Compares the opening's location point with InsertedPoint. A null InsertedPoint
            // throws, and the catch returns None.
            ElementChangeType result = ElementChangeType.None;

            try
            {
                if (this.oElement != null)
                {
                    newLocationPoint = LocationUtils.GetLocationPointPoint(this.oElement);

                    if (!PointUtils.IsTwoPointsEqual(newLocationPoint, this.InsertedPoint.GetXYZ()))
                    {
                        result = ElementChangeType.ChangePosition;
                    }
                }
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Check if pair created in current session has inerted host element data different from the host element data on already inserted opening.
        /// </summary>
        /// <param name="newHostData">Current host data of the opening.</param>
        public ElementChangeType CheckHost(ref ElementInfoCS newHostData)
        {
            // Reports ChangeHost when the opening's current host UniqueId differs from the stored
            // host GUID. Here the ids are compared with letter case.
            ElementChangeType result = ElementChangeType.None;

            try
            {
                if (this.oElement != null)
                {
                    newHostData = ElementInfoCS.GetHostData(this.oElement);

                    // Missing host data on either side counts as no change.
                    if (newHostData != null && newHostData.HostElement != null &&
                        this.HostElement != null &&
                        this.HostElement.GUID != newHostData.HostElement.UniqueId)
                    {
                        result = ElementChangeType.ChangeHost;
                    }
                }
            }
            catch
            {
            }

            return result;
        }

        public ElementChangeType CheckForm(ref OpeningShape openingShape)
        {
            // Infers the shape from which parameters the family exposes. A rectangle missing b or
            // h is reported as Round; a round opening missing D is reported as Rectangle.
            ElementChangeType result = ElementChangeType.None;
            try
            {
                if (this.oElement != null)
                {
                    if (this.CurrentElementForm == OpeningShape.Rectangle)
                    {
                        Parameter paramWidth =
                           ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.b_ParameterName);

                        Parameter paramHeight =
                            ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.h_ParameterName);

                        // Either parameter missing is enough, because the rectangular sizing needs
                        // both.
                        if (paramWidth == null ||
                            paramHeight == null)
                        {
                            openingShape = OpeningShape.Round;
                            result = ElementChangeType.ChangeForm;
                        }
                    }
                    else if (this.CurrentElementForm == OpeningShape.Round)
                    {
                        Parameter paramOuterDiameter =
                            ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.D_ParameterName);

                        if (paramOuterDiameter == null)
                        {
                            openingShape = OpeningShape.Rectangle;
                            result = ElementChangeType.ChangeForm;
                        }
                    }
                }
            }
            catch
            {
            }

            return result;
        }

        //Set undependable parameters when opening is inserted first time.

        public void SetInsertedDimmensions()
        {
            // Writes the recorded sizes back to the opening, which undoes user edits. A rectangle
            // is written only if both b and h exist.
            if (this.CurrentElementForm == OpeningShape.Rectangle)
            {
                Parameter paramWidth =
                    ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.b_ParameterName);

                Parameter paramHeight =
                    ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.h_ParameterName);

                if (paramWidth != null && paramHeight != null)
                {
                    // Height is restored from Dim1 and width from Dim2, matching the mapping used
                    // when the sizes were recorded.
                    paramHeight.Set(this.InsertedDimentions.Dim1);
                    paramWidth.Set(this.InsertedDimentions.Dim2);
                }
            }
            else if (this.CurrentElementForm == OpeningShape.Round)
            {
                Parameter paramOuterDiameter =
                    ParameterUtils.GetParameter(oElement, GlobalParametersOpenings.D_ParameterName);

                if (paramOuterDiameter != null)
                {
                    paramOuterDiameter.Set(this.InsertedDimentions.Dim1);
                }
            }
        }

        /// <summary>
        /// Writes all three stored cut offsets to the opening, but only when it is a generic model
        /// element.
        /// </summary>
        public void SetOffsets()
        {
            if (IsOpening(oElement))
            {
                SetCutOffset();
                SetAdditionalTopCutOffset();
                SetAdditionalBottomCutOffser();
            }
        }

        public void SetCutOffset()
        {
            if (IsOpening(oElement))
            {
                Parameter cutOffsetParameter =
               ParameterUtils.GetMultiLanguageParameter(oElement,
               GlobalParametersOpenings.ParameterName_CutOffset);

                // Offsets are written only to double-typed parameters found by localized name.
                if (cutOffsetParameter != null && cutOffsetParameter.StorageType == StorageType.Double)
                {
                    cutOffsetParameter.Set(this.CutOffset);
                }
            }
        }

        public void SetAdditionalTopCutOffset()
        {
            if (IsOpening(oElement))
            {
                Parameter cutOffsetParameter =
                ParameterUtils.GetMultiLanguageParameter(oElement,
                GlobalParametersOpenings.ParameterName_Additional_Top_Cut_Offset);

                if (cutOffsetParameter != null && cutOffsetParameter.StorageType == StorageType.Double)
                {
                    cutOffsetParameter.Set(this.AdditionalTopCutOffset);
                }
            }
        }

        public void SetAdditionalBottomCutOffser()
        {
            if (IsOpening(oElement))
            {
                Parameter cutOffsetParameter =
                ParameterUtils.GetMultiLanguageParameter(oElement,
                GlobalParametersOpenings.ParameterName_Additional_Bottom_Cut_Offset);

                if (cutOffsetParameter != null && cutOffsetParameter.StorageType == StorageType.Double)
                {
                    cutOffsetParameter.Set(this.AdditionalBottomCutOffset);
                }
            }
        }

        /// <summary>
        /// Writes MarkingValue into the marking shared parameter, creating and binding the
        /// parameter first if the opening lacks it.
        /// </summary>
        public void AssignMarkingValue(UIApplication uiApp)
        {
            if (IsOpening(oElement) && MarkingParameter != null)
            {
                Parameter parameterMarkingValue = this.GetOrCreateSharedParameter(uiApp, this.MarkingParameter);

                if (parameterMarkingValue != null)
                {
                    ParameterUtils.SetParameterValue(parameterMarkingValue, this.MarkingValue);
                }
            }

        }



        /// <summary>
        /// Writes the shape's description text into the shape shared parameter, creating it if
        /// needed.
        /// </summary>
        public void AssignShapeValue(UIApplication uiApp)
        {
            if (IsOpening(oElement) && ShapeParameter != null)
            {
                Parameter parameterShape = this.GetOrCreateSharedParameter(uiApp, this.ShapeParameter);
                if (parameterShape != null)
                {
                    ParameterUtils.SetParameterValue(parameterShape, this.CurrentElementForm.GetDescription());
                }
            }
        }

        /// <summary>
        /// Calculates elevation of opening.
        /// </summary>
        /// <param name="uiApp">Revit UI application.</param>
        /// <returns>Calculated elevation.</returns>
        public double CalculateElevation(UIApplication uiApp)
        {
            if (IsOpening(oElement) && this.ElevationParameter != null)
            {
                Parameter parameterElevation = this.GetOrCreateSharedParameter(uiApp, this.ElevationParameter);
                if (parameterElevation != null)
                {
                    // Example: the Project and Bottom defaults pass "PB".
                    string ElevationCalculationCodes = this.ElevationCalculationCode;
                    List<Element> items = new List<Element>();
                    items.Add(this.oElement);
                    // The calculation writes into the parameter named by the definition; the final
                    // bool is passed as false.
                    CalculateElevations.CalculateElevationss(
                        ElevationCalculationCodes,
                        items, parameterElevation.Definition.Name, uiApp, false);

                    // Fetched again so the value read is the one the calculation wrote.
                    parameterElevation = this.GetOrCreateSharedParameter(
                        uiApp, this.ElevationParameter);

                    if (parameterElevation != null)
                    {
                        return ParameterUtils.GetParameterValueAsDoubleNotNullable(parameterElevation);
                    }
                }
            }

            return 0;
        }

        /// <summary>
        /// Finds the shared parameter on the opening, or creates its definition and binds it to the
        /// opening's category, then looks again. Returns null for non-openings or when no
        /// definition is made.
        /// </summary>
        private Autodesk.Revit.DB.Parameter GetOrCreateSharedParameter(
            UIApplication uiApp, ParameterInfoBase prameterInfo)
        {
            if (IsOpening(oElement))
            {
                Autodesk.Revit.DB.Parameter parameterElevation = ParameterInfoBase.GetParameter(oElement, prameterInfo);
                if (parameterElevation == null)
                {
                    Autodesk.Revit.DB.Definition definition = prameterInfo.CreateSharedParameterDefinition(uiApp, true);
                    if (definition != null)
                    {
                        // Binding to the opening's own category gives every element of that
                        // category the parameter, not only this opening.
                        Utilities.SharedParameters.CreateSharedParameter(uiApp.ActiveUIDocument.Document, definition, true,
                            new List<Category> { oElement.Category });
                        parameterElevation = ParameterInfoBase.GetParameter(oElement, prameterInfo);
                    }
                }
                return parameterElevation;
            }

            return null;
        }

        /// <summary>
        /// Gets grouped all element pairs by host.
        /// </summary>
        /// <param name="elementPairs">List of element pairs.</param>
        /// <returns>List of element pairs grouped by host element.</returns>
        public static Dictionary<string, List<ElementPair>> GroupByHost(List<ElementPair> elementPairs)
        {
            Dictionary<string, List<ElementPair>> groupedByHosts = null;
            try
            {
                // GroupBy gathers all pairs with the same host GUID; a null GUID becomes one group
                // of its own.
                var openingsByHostGroups = elementPairs.GroupBy(op => op.HostElement.GUID).OrderBy(openingsByHostGroup => openingsByHostGroup.Key);

                // An empty result returns null instead of an empty dictionary.
                if (openingsByHostGroups != null && openingsByHostGroups.Count() > 0)
                {
                    groupedByHosts =
                        openingsByHostGroups.OrderBy(x => x.Key).ToDictionary(y => y.Key, y => y.ToList());
                }
            }
            catch
            {

            }

            return groupedByHosts;
        }

        /// <summary>
        /// Group all element pairs by element category.
        /// </summary>
        /// <param name="groupedPairsByHost">Element pairs grouped by host GUID.</param>
        /// <returns>All elements as pairs grouped by category.</returns>
        public static Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>> GroupByElementCategory(
            Dictionary<string, List<ElementPair>> groupedPairsByHost)
        {
            Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>> groupedByElementCategory =
                new Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>>();

            //Grouped by host.
            try
            {
                if (groupedPairsByHost != null && groupedPairsByHost.Count > 0)
                {

                    foreach (KeyValuePair<string, List<ElementPair>> openingsByHostGroup in groupedPairsByHost)
                    {
                        if (openingsByHostGroup.Value != null)
                        {
                            foreach (ElementPair oPair in openingsByHostGroup.Value)
                            {
                                // Pairs without a cutting element are left out.
                                if (oPair.CuttingElement != null)
                                {
                                    ElementCategory category = oPair.CuttingElement.ElementCategory;
                                    if (!groupedByElementCategory.ContainsKey(oPair.CuttingElement.ElementCategory))
                                    {
                                        groupedByElementCategory.Add(
                                        oPair.CuttingElement.ElementCategory, new Dictionary<string, List<ElementPair>>());
                                    }

                                    if (!groupedByElementCategory[category].ContainsKey(openingsByHostGroup.Key))
                                    {
                                        groupedByElementCategory[category].Add(openingsByHostGroup.Key, new List<ElementPair>());
                                    }

                                    // A host GUID can appear under several categories when its
                                    // pairs have different cutters.
                                    groupedByElementCategory[category][openingsByHostGroup.Key].Add(oPair);
                                }
                            }
                        }
                    }
                }
            }
            catch
            {

            }


            return groupedByElementCategory;
        }

        /// <summary>
        /// Adds an outer grouping by the insulation thickness from each pair's joinery settings.
        /// Thicknesses within the IsDoublesEqual tolerance share a key, and the first value seen
        /// becomes that key. An exception stops the grouping and returns what was built so far.
        /// </summary>
        public static Dictionary<double,
            Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>>>
                GroupByInsulationThincnessElementCategoryAndHost(
            Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>> groupedByElementCatgoryAndHost)
        {
            Dictionary<double, Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>>>
                groupedByInsulationThincness =
                new Dictionary<double, Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>>>();

            //Grouped by host.
            try
            {
                if (groupedByElementCatgoryAndHost != null && groupedByElementCatgoryAndHost.Count > 0)
                {
                    foreach (KeyValuePair<ElementCategory, Dictionary<string, List<ElementPair>>> groupedByElementCatg in groupedByElementCatgoryAndHost)
                    {
                        if (groupedByElementCatg.Value != null)
                        {
                            foreach (KeyValuePair<string, List<ElementPair>> funcTypy in groupedByElementCatg.Value)
                            {
                                if (funcTypy.Value != null)
                                {
                                    foreach (ElementPair oPair in funcTypy.Value)
                                    {
                                        if (oPair.CuttingElement != null)
                                        {
                                            // Keys are doubles, so a tolerance search is used
                                            // instead of ContainsKey.
                                            if (!groupedByInsulationThincness.Keys.Any(
                                                x => DoubleUtilities.IsDoublesEqual(x,
                                                oPair.JoinerySettings.InsulationThicknessByConfig)))
                                            {
                                                groupedByInsulationThincness.Add(
                                                    oPair.JoinerySettings.InsulationThicknessByConfig,
                                                    new Dictionary<ElementCategory, Dictionary<string, List<ElementPair>>>());
                                            }

                                            // The tolerance match is repeated to find the bucket
                                            // this pair belongs to.
                                            foreach (var thicknes in groupedByInsulationThincness)
                                            {
                                                if (DoubleUtilities.IsDoublesEqual(
                                                    thicknes.Key, oPair.JoinerySettings.InsulationThicknessByConfig))
                                                {
                                                    if (!thicknes.Value.ContainsKey(groupedByElementCatg.Key))
                                                    {
                                                        thicknes.Value.Add(
                                                            oPair.CuttingElement.ElementCategory,
                                                            new Dictionary<string, List<ElementPair>>());
                                                    }
                                                    if (!thicknes.Value[groupedByElementCatg.Key].ContainsKey(funcTypy.Key))
                                                    {
                                                        thicknes.Value[groupedByElementCatg.Key].Add(funcTypy.Key,
                                                            new List<ElementPair>());
                                                    }
                                                    thicknes.Value[groupedByElementCatg.Key][funcTypy.Key].Add(oPair);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch
            {

            }


            return groupedByInsulationThincness;
        }

        /// <summary>
        /// Gets host element's plane.
        /// </summary>
        /// <param name="origin">Origin of plane.</param>
        /// <returns>Host element's plane.</returns>
        public Plane GetHostPlane(XYZ origin, bool inverted = true)
        {
            try
            {
                if (origin != null && WidthVector != null &&
                    HeightVector != null)
                {
                    return new Plane(HeightVector.GetXYZ(), WidthVector.GetXYZ(), origin);
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Open XML file with opening pairs.
        /// </summary>
        /// <param name="filePath">The full path to the opened file.</param>
        /// <returns>An element pairs list.</returns>
        public static List<ElementPair> OpenXmlFile(string filePath)
        {
            try
            {
                return ApplicationData.DeserializeXmlFromPath(typeof(List<ElementPair>), filePath) as List<ElementPair>;
            }
            catch
            {
            }

            return null;
        }


        /// <summary>
        /// Turns pairs into list items: a host item and a cutting item per pair, each pointing back
        /// to its pair. Items for elements in linked documents are marked ReadOnly so they cannot
        /// be edited.
        /// </summary>
        public static List<TelveTor.ElementExtentions.ElementInfoCS> ConvertElementPairsToElementInfoCSList(
            List<ElementPair> elementPairs, Document currentDoc)
        {
            List<TelveTor.ElementExtentions.ElementInfoCS> items = new List<TelveTor.ElementExtentions.ElementInfoCS>();
            try
            {
                // Null or empty input gives an empty list.
                if (!CollectionUtils.IsNullOrEmpty(elementPairs))
                {
                    foreach (ElementPair pair in elementPairs)
                    {
                        if (pair != null)
                        {
                            if (pair.HostElement != null)
                            {
                                try
                                {
                                    // The host item is added even when its element is missing,
                                    // because the helper keeps the pair link.
                                    var hostElementInfo = GetPairsHostElementInfo(pair);
                                    if (hostElementInfo != null)
                                    {
                                        try
                                        {
                                            if (currentDoc != null &&
                                                hostElementInfo.Element != null &&
                                                DocumentUtils.IsElementLinked(hostElementInfo.Element, currentDoc))
                                            {
                                                hostElementInfo.ReadOnly = true;
                                            }
                                        }
                                        catch
                                        {
                                        }

                                        items.Add(hostElementInfo);
                                    }
                                }
                                catch
                                {

                                }
                            }

                            if (pair.CuttingElement != null)
                            {
                                try
                                {
                                    // The cutting item shows the inserted opening if there is one,
                                    // otherwise the cutter.
                                    var cuttingElementInfo = GetPairsCuttingElementInfo(pair);
                                    if (cuttingElementInfo != null)
                                    {
                                        try
                                        {
                                            if (currentDoc != null &&
                                                cuttingElementInfo.Element != null &&
                                                DocumentUtils.IsElementLinked(cuttingElementInfo.Element, currentDoc))
                                            {
                                                cuttingElementInfo.ReadOnly = true;
                                            }
                                        }
                                        catch
                                        {
                                        }
                                        items.Add(cuttingElementInfo);
                                    }
                                }
                                catch
                                {

                                }
                            }
                        }
                    }
                }
            }
            catch
            {

            }

            return items;
        }

        /// <summary>
        /// Wraps the host in an ElementInfoCS whose AdditionalData points back to the pair. The
        /// element is set only when present.
        /// </summary>
        public static TelveTor.ElementExtentions.ElementInfoCS GetPairsHostElementInfo(ElementPair pair)
        {
            if (pair.HostElement != null)
            {
                try
                {
                    TelveTor.ElementExtentions.ElementInfoCS elementInfo = new TelveTor.ElementExtentions.ElementInfoCS();

                    if (pair.HostElement.oElement != null)
                    {
                        elementInfo.Init(pair.HostElement.oElement);
                    }

                    elementInfo.AdditionalData = pair;
                    // The hard cast throws if HostElement is not an ISpecialStructWithElementId;
                    // the catch then returns null.
                    elementInfo.AdditionalElement = (TelveTor.ElementUtils.StorageClasses.ISpecialStructWithElementId)pair.HostElement;

                    return elementInfo;
                }
                catch
                {

                }
            }

            return null;
        }

        /// <summary>
        /// Wraps the opening, or else the cutter, in an ElementInfoCS. AdditionalElement is set
        /// with an as-cast and may be null.
        /// </summary>
        public static TelveTor.ElementExtentions.ElementInfoCS GetPairsCuttingElementInfo(ElementPair pair)
        {
            if (pair.CuttingElement != null)
            {
                try
                {
                    TelveTor.ElementExtentions.ElementInfoCS elementInfo = new TelveTor.ElementExtentions.ElementInfoCS();

                    // The inserted opening takes precedence, so the list item represents what was
                    // cut.
                    if (pair.oElement != null)
                    {
                        elementInfo.Init(pair.oElement);
                    }
                    else
                        if (pair.CuttingElement.oElement != null)
                    {
                        elementInfo.Init(pair.CuttingElement.oElement);
                    }

                    elementInfo.AdditionalData = pair;
                    elementInfo.AdditionalElement = pair.CuttingElement as ISpecialStructWithElementId;

                    return elementInfo;
                }
                catch
                {

                }
            }

            return null;
        }

        /// <summary>
        /// For a family instance in a predefined cutting category, asks IfcGeometry for insert
        /// data. With data and ENABLE_IFC_ELEMENTS on, it fills the cutting element's IFC fields
        /// and id and exits. With data but the flag off it returns false; without data the result
        /// becomes true. Every other path clears the IFC fields.
        /// </summary>
        public static bool IsElementIFCElement(Element el, ElementPair oElementPair)
        {
            bool result = false;
            try
            {
                if ((el is FamilyInstance) && (GlobalParametersOpenings.predefinedCategoriesCutting.Contains(el.Category.Id.IntegerValue)))
                {
                    // The integer category id is cast to BuiltInCategory for the IFC lookup.
                    BuiltInCategory category = (BuiltInCategory)el.Category.Id.IntegerValue;
                    InsertElementData data = IfcGeometry.GetInsertElementData(el, category, false);
                    if (data != null)
                    {
                        if (ElementChecker.ENABLE_IFC_ELEMENTS)
                        {
                            oElementPair.CuttingElement.IsIFCElement = true;
                            oElementPair.CuttingElement.IFCElementData = data;
                            // The IFC GUID text read from the element is kept for matching in
                            // IsEqual.
                            oElementPair.CuttingElement.IFC_GUID =
                                ParameterUtils.GetParameterValueString(el, BuiltInParameter.IFC_GUID);

                            oElementPair.CuttingElement.Id = el.Id.IntegerValue;
                            return result;
                        }
                        return false;
                    }
                    result = true;
                }
                // Reached when no IFC data was kept, so any earlier IFC state is cleared.
                oElementPair.CuttingElement.IsIFCElement = false;
                oElementPair.CuttingElement.IFCElementData = null;
            }
            catch { }
            return result;
        }

        /// <summary>
        /// A pair counts as joined when it has at least one sub-pair.
        /// </summary>
        public static bool IsOpeningJoined(ElementPair elPair)
        {
            try
            {
                return !CollectionUtils.IsNullOrEmpty(elPair.SubElementPairs);
            }
            catch
            {

            }

            return false;
        }

        /// <summary>
        /// Returns the leaf pairs of a joined opening. Example: A with subs B and C, where B has D
        /// and E, gives D, E, C.
        /// </summary>
        public static List<ElementPair> GetLowestLevelOpenings(ElementPair elementPair)
        {
            List<ElementPair> lowestLevelOpenings = new List<ElementPair>();
            try
            {
                GetLowestLevel(elementPair, ref lowestLevelOpenings);
            }
            catch
            {

            }

            return lowestLevelOpenings;
        }

        /// <summary>
        /// Depth-first walk; a pair that is not joined is itself a leaf.
        /// </summary>
        public static void GetLowestLevel(ElementPair elementPair, ref List<ElementPair> lowestLevelOpenings)
        {
            if (IsOpeningJoined(elementPair))
            {
                foreach (var p in elementPair.SubElementPairs)
                {
                    GetLowestLevel(p, ref lowestLevelOpenings);
                }
            }
            else
            {
                lowestLevelOpenings.Add(elementPair);
            }
        }

        /// <summary>
        /// Two pairs match when the cutter category names, cut category names and host ids agree
        /// and, where both sides have them, the cutter and host GUIDs agree case-insensitively. IFC
        /// cutters can also match by IFC GUID and host id. Any exception returns false.
        /// </summary>
        public static bool IsEqual(ElementPair xmlOpening, ElementPair rvtOpening)
        {
            try
            {
                if (xmlOpening != null && rvtOpening != null)
                {
                    if ((xmlOpening.CuttingElement.Category.Name == rvtOpening.CuttingElement.Category.Name &&
                        xmlOpening.CuttingElement.CutCategoryName == rvtOpening.CuttingElement.CutCategoryName &&
                        xmlOpening.HostElement.Id == rvtOpening.HostElement.Id &&
                        xmlOpening.HostElement.Id == rvtOpening.HostElement.Id
                        ))
                    {
                        // A GUID is compared only when both sides have one; a blank GUID on either
                        // side does not block the match.
                        if (!String.IsNullOrWhiteSpace(xmlOpening.CuttingElement.GUID))
                        {
                            if (!String.IsNullOrWhiteSpace(rvtOpening.CuttingElement.GUID))
                            {
                                if (xmlOpening.CuttingElement.GUID.ToLower() != rvtOpening.CuttingElement.GUID.ToLower())
                                {
                                    return false;
                                }
                            }
                            else if (!String.IsNullOrWhiteSpace(rvtOpening.CuttingElement.GUID))
                            {
                                if (xmlOpening.CuttingElement.GUID.ToLower() != rvtOpening.CuttingElement.GUID.ToLower())
                                {
                                    return false;
                                }
                            }
                        }

                        if (!String.IsNullOrWhiteSpace(xmlOpening.HostElement.GUID))
                        {
                            if (!String.IsNullOrWhiteSpace(rvtOpening.HostElement.GUID))
                            {
                                if (xmlOpening.HostElement.GUID.ToLower() != rvtOpening.HostElement.GUID.ToLower())
                                {
                                    return false;
                                }
                            }
                            else if (!String.IsNullOrWhiteSpace(rvtOpening.HostElement.GUID))
                            {
                                if (xmlOpening.HostElement.GUID.ToLower() != rvtOpening.HostElement.GUID.ToLower())
                                {
                                    return false;
                                }
                            }
                        }
                        return true;
                    }
                    else if (
                         xmlOpening.CuttingElement.IsIFCElement &&
                        !String.IsNullOrWhiteSpace(xmlOpening.CuttingElement.IFC_GUID) &&
                        xmlOpening.CuttingElement.IFC_GUID == rvtOpening.CuttingElement.IFC_GUID &&
                        xmlOpening.HostElement.Id == rvtOpening.HostElement.Id
                        )
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// True if xmlOpening matches rvtOpening or any sub-pair at any depth below it, checked
        /// recursively.
        /// </summary>
        public static bool IsEqualOrSubOpening(ElementPair xmlOpening, ElementPair rvtOpening)
        {
            try
            {
                if (IsEqual(xmlOpening, rvtOpening))
                {
                    return true;
                }
                else if (rvtOpening.SubElementPairs != null && rvtOpening.SubElementPairs.Count > 0)
                {
                    foreach (ElementPair sub in rvtOpening.SubElementPairs)
                    {
                        if (IsEqualOrSubOpening(xmlOpening, sub))
                        {
                            return true;
                        }
                    }
                }
            }
            catch
            {

            }

            return false;
        }

        /// <summary>
        /// Like IsEqualOrSubOpening, but rvtOpening itself is not compared, only its sub-pairs.
        /// </summary>
        public static bool IsEqualSubOpening(ElementPair xmlOpening, ElementPair rvtOpening)
        {
            try
            {
                if (xmlOpening != null && rvtOpening != null && rvtOpening.SubElementPairs != null &&
                    rvtOpening.SubElementPairs.Count > 0)
                {
                    foreach (ElementPair sub in rvtOpening.SubElementPairs)
                    {
                        if (IsEqualOrSubOpening(xmlOpening, sub))
                        {
                            return true;
                        }
                    }
                }
            }
            catch
            {

            }

            return false;
        }

        /// <summary>
        /// Unwraps an ElementInfoCS; a null info, a null element or an exception gives false.
        /// </summary>
        public static bool IsOpening(TelveTor.ElementExtentions.ElementInfoCS elementInfo)
        {
            try
            {
                if (elementInfo != null && elementInfo.Element != null)
                {
                    return IsOpening(elementInfo.Element);
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Openings are recognized by the generic model category alone, so any generic model
        /// passes.
        /// </summary>
        public static bool IsOpening(Autodesk.Revit.DB.Element element)
        {
            try
            {
                if (element != null && element.Category != null &&
                    element.Category.Id.IntegerValue == (int)(BuiltInCategory.OST_GenericModel))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }


        /// <summary>
        /// Unwraps an ElementInfoCS; a null info, a null element or an exception gives false.
        /// </summary>
        public static bool IsMepCurve(TelveTor.ElementExtentions.ElementInfoCS elementInfo)
        {
            try
            {
                if (elementInfo != null && elementInfo.Element != null)
                {
                    return IsMepCurve(elementInfo.Element);
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Tests membership in GlobalParametersOpenings.StructuralOpeningCategories by integer
        /// category id.
        /// </summary>
        public static bool IsMepCurve(Autodesk.Revit.DB.Element element)
        {
            try
            {
                if (element != null && element.Category != null &&
                    GlobalParametersOpenings.StructuralOpeningCategories.Contains(element.Category.Id.IntegerValue))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Updates or inserts new pair based on internal calculations.
        /// <br>If element was deleted or link with host was modified pair in these cases will be just deleted</br>
        /// </summary>
        /// <param name="cutDocumentManager">Cut document manager.</param>
        /// <param name="undo">Option that tells method to undo all stored modofications in this pair in active session.</param>
        /// <param name="changeResult">Output result of modification that method creates.</param>
        /// <returns>True of succeded, false if not.</returns>
        public bool InsertUpdatePair(CutDocumentManager cutDocumentManager, bool undo, ref ElementChangeTypeResult changeResult)
        {
            // Acts on the state set by FindChanges. Add inserts and fills in the parameters,
            // Delete removes the opening, and the other states go through UpdatePair.
            if (cutDocumentManager != null &&
                this.PairStateType != ElementChangeType.None)
            {
                switch (this.PairStateType)
                {
                    case ElementChangeType.INVALID:
                    case ElementChangeType.None:
                        return false;
                    case ElementChangeType.Delete:
                        // The opening is removed but the pair itself is not changed here.
                        DocumentUtils.DeleteElement(this.oElement);
                        changeResult = ElementChangeTypeResult.Updated;
                        break;
                    case ElementChangeType.Add:
                        // AddOpening chooses the insertion route from the host type.
                        this.AddOpening(cutDocumentManager.UiApp);
                        if (this.oElement != null)
                        {

                            //Set pair element type null after inserting to symbol.
                            this.PairStateType = ElementChangeType.None;
                            // The actual point after insertion becomes the reference for later
                            // CheckPosition calls.
                            this.InsertedPoint = new XYZPoint(LocationUtils.GetLocationPointPoint(this.oElement));
                            this.GUID = this.oElement.UniqueId;
                            this.Id = this.oElement.Id.IntegerValue;

                            //Set cut offsetsand additional bottom and top cut offsets
                            this.SetOffsets();

                            //Assign shared parameter value.
                            this.AssignMarkingValue(cutDocumentManager.UiApp);
                            this.AssignShapeValue(cutDocumentManager.UiApp);
                            // Elevation is computed last, after the other parameters are set.
                            this.CalculateElevation(cutDocumentManager.UiApp);

                            changeResult = ElementChangeTypeResult.Inserted;
                            return true;
                        }
                        // No opening was created; the state stays Add, so the next run tries
                        // again.
                        return false;
                    default:
                        // UpdatePair either reverts the opening (undo) or takes the user's edits
                        // into the pair.
                        this.UpdatePair(cutDocumentManager.UiApp, undo);
                        this.CalculateElevation(cutDocumentManager.UiApp);
                        // UpdatePair resets the state to None only when it ran to the end, so None
                        // here means the update succeeded.
                        if (PairStateType == ElementChangeType.None)
                        {
                            changeResult = ElementChangeTypeResult.Updated;
                            return true;
                        }
                        return false;
                }
            }
            return false;
        }

        /// <summary>
        /// Add opening in host element.
        /// </summary>
        /// <param name="uiApp">UIApplication of Revit.</param>
        private void AddOpening(UIApplication uiApp)
        {
            // Picks the insertion route by host; the first match wins. HostElement.oElement must
            // not be null, because the category tests below read its Category without a guard.
            if (this.HostElement.oElement is Autodesk.Revit.DB.Wall)
            {
                this.AddOpeningInWall(uiApp);
            }
            else if (this.HostElement.oElement is Autodesk.Revit.DB.CeilingAndFloor ||
                this.HostElement.oElement is Autodesk.Revit.DB.Floor)
            {
                // Floors and ceilings share the face-based path with roofs.
                this.AddOpeningInFloorCeilingRoof(uiApp);
            }
            else if (this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs ||//Roof
                (int)this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings)//Ceiling
            {
                // Roofs and ceilings are recognized here by category, for elements that failed the
                // type checks above.
                this.AddOpeningInFloorCeilingRoof(uiApp);
            }
            else if (this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralColumns ||
                this.HostElement.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFraming)
            {
                // Beams and columns use the framing path with its slope widening.
                this.AddOpeningInStructuralFraming(uiApp);
            }
        }

        /// <summary>
        /// Update opening and pair data in Revit.
        /// </summary>
        /// <param name="uiApp">UIApplication of Revit.</param>
        private void UpdatePair(UIApplication uiApp, bool undo)
        {
            // Handles each kind of change in turn: form, position, size, offsets, then host. undo
            // puts the opening back to the stored data; otherwise the pair takes the opening's
            // current values. On success PairStateType is set to None.
            try
            {
                //Check form and apply changes.
                OpeningShape openingShape = this.CurrentElementForm;
                ElementChangeType formChange = this.CheckForm(ref openingShape);
                if (formChange != ElementChangeType.None)
                {
                    // Undo switches the instance back to the type for the stored shape.
                    if (undo)
                    {
                        FamilySymbol newFs =
                            CutDocumentManager.GetOpeningSymbolByOpeningShape(uiApp.ActiveUIDocument.Document, this.CurrentElementForm);

                        if (newFs != null)
                        {
                            this.oElement.ChangeTypeId(newFs.Id);
                        }
                    }
                    else
                    {
                        // Accepting the change records the detected shape as both the requested
                        // and the current form.
                        this.ElementForm = openingShape;
                        this.CurrentElementForm = openingShape;
                    }
                }

                //Check position and apply changes.
                XYZ newLocationPoint = new XYZ();
                ElementChangeType positionChange = this.CheckPosition(ref newLocationPoint);
                if (positionChange != ElementChangeType.None)
                {
                    // Undo moves the opening back to the recorded point.
                    if (undo)
                    {
                        (oElement.Location as LocationPoint).Point = this.InsertedPoint.GetXYZ();
                    }
                    else
                    {
                        // Accepting records the current point as the new reference.
                        this.InsertedPoint = new XYZPoint(newLocationPoint);
                    }
                }

                //Check dimensions and apply changes.
                double newWidthOrInnerDiameter = 0;
                double newHeightOrOuterDiameter = 0;
                double newInsulationThickness = 0;
                ElementChangeType dimensionChange = this.CheckDimenisons(
                    ref newWidthOrInnerDiameter, ref newHeightOrOuterDiameter, ref newInsulationThickness);
                if (dimensionChange != ElementChangeType.None)
                {
                    if (undo)
                    {
                        // Undo writes the recorded sizes back to the parameters.
                        this.SetInsertedDimmensions();
                    }
                    else
                    {
                        //Set inner and outer diameters.
                        this.Dimentions.Dim1 = newHeightOrOuterDiameter;
                        this.Dimentions.Dim2 = newWidthOrInnerDiameter;
                        this.InsertedDimentions.Dim1 = newHeightOrOuterDiameter;
                        this.InsertedDimentions.Dim2 = newWidthOrInnerDiameter;
                        //Set insulation thickness.
                        this.CuttingElement.InsulationThickness = newInsulationThickness;
                    }
                }

                //Set offsets
                double newCutOffset = 0;
                double newAdditionalCutTopOffset = 0;
                double newAdditionalCutBottomOffset = 0;
                ElementChangeType cutOffsetChange = this.CheckForCutOffset(
                    ref newCutOffset, ref newAdditionalCutTopOffset, ref newAdditionalCutBottomOffset);
                if (cutOffsetChange != ElementChangeType.None)
                {
                    if (undo)
                    {
                        // Undo rewrites the stored offsets to the opening.
                        this.SetOffsets();
                    }
                    else
                    {
                        // Accepting takes the opening's offsets into the pair.
                        this.CutOffset = newCutOffset;
                        this.AdditionalTopCutOffset = newAdditionalCutTopOffset;
                        this.AdditionalBottomCutOffset = newAdditionalCutBottomOffset;
                    }
                }

                // Check host
                ElementInfoCS newHostData = null;
                ElementChangeType hostChange = this.CheckHost(
                    ref newHostData);
                if (hostChange != ElementChangeType.None)
                {
                    // A host change is always accepted, even under undo, because the opening
                    // cannot be re-hosted here.
                    this.HostElement = new HostElement(newHostData.HostElement);
                }

                // move element if host is different (graphics problem fix)
                Autodesk.Revit.DB.ElementTransformUtils.MoveElement(oElement.Document, oElement.Id, Autodesk.Revit.DB.XYZ.Zero);

                // Skipped if any step threw, so InsertUpdatePair then reports failure.
                PairStateType = ElementChangeType.None;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Collects export parameters common to all cutting elements of the pairs.
        /// </summary>
        /// <param name="pairs">Element pairs.</param>
        /// <returns>Common export parameters; differing values are marked as various or cleared.</returns>
        public static List<ParameterInfo> GetCommonExportParameters(List<ElementPair> pairs)
        {
            List<ParameterInfo> commonParameters = new List<ParameterInfo>();
            try
            {
                if (!CollectionUtils.IsNullOrEmpty(pairs))
                {
                    foreach (ElementPair pair in pairs)
                    {
                        if (pair != null && pair.CuttingElement != null &&
                            !CollectionUtils.IsNullOrEmpty(pair.CuttingElement.ExportParameters))
                        {
                            foreach (ParameterInfo parameterInfo in pair.CuttingElement.ExportParameters)
                            {
                                if (parameterInfo != null)
                                {
                                    string piName = ParameterInfo.GetParameterInfoName(parameterInfo);
                                    // Names come from GetParameterInfoName and are matched
                                    // exactly.
                                    if (!commonParameters.Any(x => x.Name == piName))
                                    {
                                        ParameterInfo clone = new ParameterInfo();
                                        // A clone is stored so that marking a value as various
                                        // does not change the pair's own parameter.
                                        parameterInfo.ClonePi(clone);
                                        commonParameters.Add(clone);
                                    }
                                    else
                                    {
                                        ParameterInfo existing = commonParameters.Find(x => x.Name == piName);
                                        // Values are compared as stored; once a value is marked
                                        // various, any later value also differs from it and keeps
                                        // it marked.
                                        if (existing != null && existing.Value != parameterInfo.Value)
                                        {
                                            switch (existing.StorageType)
                                            {
                                                case StorageType.None:
                                                case StorageType.String:
                                                    existing.Value = Localization.GetString("globalCaptionVarious");
                                                    break;
                                                default:
                                                    existing.Value = string.Empty;
                                                    break;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            return commonParameters;
        }

        /// <summary>
        /// Checks if opening lies on the projection of the window point to the wall location line.
        /// </summary>
        /// <param name="opening">Opening element.</param>
        /// <param name="lpWindow">Location point of the window.</param>
        /// <param name="wall">Host wall.</param>
        /// <param name="translation">Vector that moves the opening to the valid position.</param>
        /// <returns>True if position is valid, false otherwise.</returns>
        public static bool IsValidPosition(Autodesk.Revit.DB.Element opening, XYZ lpWindow, Autodesk.Revit.DB.Wall wall, out XYZ translation)
        {
            // Projects the window point onto the wall's location curve and keeps the window's
            // height. The opening must sit at that point within 0.001. Example: expected (10, 2,
            // 3) and opening (10, 2.5, 3) give translation (0, −0.5, 0) and false.
            translation = XYZ.Zero;
            // An invalid wall skips the check and reports the position as valid with a zero
            // translation.
            if (CommonOpening.IsWallValid(wall))
            {
                LocationCurve wallLocation = LocationUtils.GetLocationCurve(wall);
                IntersectionResult projection = wallLocation.Curve.Project(lpWindow);
                if (projection != null && projection.XYZPoint != null)
                {
                    // The window's Z is used so that only the plan offset from the wall line is
                    // corrected.
                    XYZ expectedPoint = new XYZ(projection.XYZPoint.X, projection.XYZPoint.Y, lpWindow.Z);
                    XYZ openingPoint = LocationUtils.GetLocationPointPoint(opening);
                    // Both the API tolerance test and the 0.001 distance must fail before a move
                    // is requested.
                    if (!expectedPoint.IsAlmostEqualTo(openingPoint) &&
                        expectedPoint.DistanceTo(openingPoint) > 0.001)
                    {
                        translation = expectedPoint - openingPoint;
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// True when the instance's host is the given element, compared by element id. Any
        /// exception, including a null host argument, gives false.
        /// </summary>
        private static bool IsHostValid(FamilyInstance element, Autodesk.Revit.DB.Element host)
        {
            try
            {
                if (element.Host != null && element.Host.Id == host.Id)
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }
    }
}
