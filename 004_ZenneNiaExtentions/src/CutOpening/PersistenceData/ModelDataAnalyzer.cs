/*
 * Reads cut-opening element pairs that are stored in the project document or read from an HTML or
 * XML export, finds each pair's cutting element in the model, and computes location lines, shape
 * and sizes for openings. The class keeps two lists: InsertedPairs holds pairs already recorded in
 * the document, and ReadPairs holds pairs read from a file; the filter methods remove read pairs
 * that match an inserted one. For HTML input, ReadHtmlAndExtractElementPairs fills the read list,
 * and AnalyzeHtmlData then runs GetModelData, duplicate and host cleanup, and user reports.
 * GetModelData maps geometry between linked documents and checks each line against its host. A
 * second part builds structural opening pairs from windows and doors that meet walls of the
 * current document, and stored lists are rewritten inside a DocManager transaction whenever stale
 * entries are dropped.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.UI;
using Tallenex.Mui;
using TelveTor.Geometry;
using TelveTor.Utilities;
using TelveTor.ElementUtils;
using TelveTor.MepUtils;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using TelveTor.ElementUtils.StorageClasses;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Openings;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Utilities;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.InsertElements;
using ZenneNia.Extentions.CutOpening.HtmlParser;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    public class ModelDataAnalyzer
    {
        /// <summary>
        /// Passed with every persistence rewrite to TaskExecutor.ExecuteTaskModalOrModless as the
        /// domain the task runs under.
        /// </summary>
        public string ModelessDomainName = "FE6C0A37-F059-4377-94BF-753AECBDC713";
        #region Private memebers

        /// <summary>
        /// Gives access to the current project document, linked documents, transactions and element
        /// lookups; every method below goes through it.
        /// </summary>
        private CutDocumentManager _docManager;

        /// <summary>
        /// Filled by the HTML parser through a ref to this field, and AnalyzeHtmlData works on the
        /// field directly, so the property and the field refer to the same list unless the setter
        /// replaces it.
        /// </summary>
        private List<ElementPair> _readPairs = new List<ElementPair>();
        /// <summary>
        /// Pairs already recorded in the document; set by ExtractExistingPairsFromDocument or
        /// ExtractStructuralPairs and narrowed or marked by the filter methods.
        /// </summary>
        private List<ElementPair> _insertedPairs = new List<ElementPair>();

        #endregion

        #region  Public properties
        public CutDocumentManager DocManager
        {
            get { return _docManager; }
            set { _docManager = value; }
        }

        public List<ElementPair> ReadPairs
        {
            get { return _readPairs; }
            set { _readPairs = value; }
        }

        /// <summary>
        /// The getter recreates an empty list when the field is null, so callers can call RemoveAll
        /// or ForEach on it without a null check, even after null was assigned.
        /// </summary>
        public List<ElementPair> InsertedPairs
        {
            get
            {
                if (_insertedPairs == null)
                {
                    _insertedPairs = new List<ElementPair>();
                }
                return _insertedPairs;
            }
            set { _insertedPairs = value; }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// The flag is only forwarded to CutDocumentManager, which builds the document list used by
        /// every later lookup.
        /// </summary>
        public ModelDataAnalyzer(UIApplication uiApp, bool includeDocumentInstances)
        {
            DocManager = new CutDocumentManager(uiApp, includeDocumentInstances);
        }
        #endregion

        #region Public selection methods

        public List<DocumentInfo> SelectedLinkedDocumentInformationData;

        /// <summary>
        /// GetModelData appends every pair, or joined sub-pair, whose cutting element cannot be
        /// resolved; AnalyzeHtmlData compares its count with the read list and removes these pairs
        /// afterwards.
        /// </summary>
        public List<ElementPair> _itemsNotInModel = new List<ElementPair>();

        /// <summary>
        /// Loads the pairs stored in the current document, drops those whose opening element no
        /// longer exists, and rewrites the stored data when anything was dropped. InsertedPairs is
        /// replaced only when pairs remain, so if every stored opening is gone it keeps its
        /// previous contents.
        /// </summary>
        public void ExtractExistingPairsFromDocument()
        {
            List<ElementPair> exisitingPairs = ElementPairCollection.ReadElementPairCollectionForDocument(DocManager.CurrentProjectDocument);
            if (!exisitingPairs.IsNullOrEmpty())
            {
                // RemoveAll returns how many stale pairs were dropped; a non-zero count is the
                // only case that triggers a rewrite of the stored data.
                int checkCount = exisitingPairs
                    .RemoveAll(x => DocManager.GetOpening(x) == null);
                if (checkCount > 0)
                {
                    // The lambda captures the trimmed list, so the document is saved with exactly
                    // the pairs that still have an opening.
                    ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(() => UpdateOpeningPersistance(exisitingPairs), ModelessDomainName);
                }

                if (!exisitingPairs.IsNullOrEmpty())
                {
                    InsertedPairs = exisitingPairs;
                }

            }
        }

        /// <summary>
        /// Opens a transaction titled with the localized message, saves the given pairs into the
        /// document and commits. Any exception is caught here and not reported, so the caller
        /// cannot tell whether the save happened.
        /// </summary>
        public void UpdateOpeningPersistance(List<ElementPair> pairs)
        {
            try
            {
                DocManager.StartTransaction(Localization.GetString("messageUpdatingCutOpeningData"));
                ElementPairCollection.SaveElementPairs(DocManager.CurrentProjectDocument, pairs);
                DocManager.CommitTransaction();
            }
            catch { }

        }

        /// <summary>
        /// The parser adds the pairs it reads to _readPairs through the ref parameter; the method
        /// only passes the parser's success flag on.
        /// </summary>
        public bool ReadHtmlAndExtractElementPairs(string filePath)
        {
            MepHtmlParser defaultHandler = new MepHtmlParser(DocManager);
            if (defaultHandler.ReadHtml(ref _readPairs, filePath))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Works in two steps with the match arguments in opposite orders. First InsertedPairs is
        /// narrowed to pairs that some read pair equals or contains as a sub-opening; then every
        /// read pair that equals or is a sub-opening of a remaining inserted pair is removed.
        /// Example: inserted A and B, read A′ and C with A′ matching A; inserted becomes [A] and
        /// read becomes [C].
        /// </summary>
        public void FilterReadPairsByAlreadyInsertedForHtmRead()
        {
            if (!InsertedPairs.IsNullOrEmpty()
                    && !ReadPairs.IsNullOrEmpty())
            {
                // Inserted pairs with no counterpart in the HTML file are dropped from the session
                // list here, unlike the XML variant, which keeps them and only marks them.
                InsertedPairs.RemoveAll(x => !ReadPairs.Any(i => ElementPair.IsEqualOrSubOpening(i, x)));
                if (!InsertedPairs.IsNullOrEmpty())
                {
                    ReadPairs
                        .RemoveAll(x => InsertedPairs.Any(i => ElementPair.IsEqualOrSubOpening(x, i)));
                }
            }
        }

        /// <summary>
        /// Keeps every inserted pair but marks those missing from the XML file, then removes from
        /// ReadPairs each pair already covered by an inserted one, so only new openings are left to
        /// create.
        /// </summary>
        public void FilterReadPairsByAlreadyInsertedForXMLRead()
        {
            if (!InsertedPairs.IsNullOrEmpty()
                    && !ReadPairs.IsNullOrEmpty())
            {
                // States are reset first so marks left from an earlier read in the same session do
                // not carry over to pairs that are now found.
                InsertedPairs.ForEach(x => x.PairStateTypeInSession = ElementChangeType.None);
                InsertedPairs.ForEach(x =>
                {
                    if (!ReadPairs.Any(i => ElementPair.IsEqualOrSubOpening(i, x)))
                    {
                        // Only the inserted-to-read direction decides this mark: an inserted pair
                        // counts as found when some read pair equals it or is its parent opening.
                        x.PairStateTypeInSession = ElementChangeType.NotFoundInReadFile;
                    }
                });

                if (!InsertedPairs.IsNullOrEmpty())
                {
                    ReadPairs
                        .RemoveAll(x => InsertedPairs.Any(i => ElementPair.IsEqualOrSubOpening(x, i)));
                }



            }
        }

        /// <summary>
        /// Returns false when there are no read pairs, when GetModelData leaves none, or when
        /// ShowLoggerFromReadHTML returns false. Otherwise it warns about pairs missing from the
        /// model, removes them, shows any excluded-element log, and returns true with _readPairs
        /// holding the pairs to process.
        /// </summary>
        public bool AnalyzeHtmlData()
        {
            if (!_readPairs.IsNullOrEmpty())
            {
                // Resolves elements and computes geometry; invalid and unsupported pairs are
                // removed from the list here, while missing ones stay in it and are only recorded
                // in _itemsNotInModel.
                GetModelData(ref _readPairs);
                if (_readPairs.IsNullOrEmpty()) { return false; }
                bool notSupportedHostElements = false;
                // Removes duplicate cutting/host combinations and foundation hosts that are not
                // floors; the flag becomes true only when every remaining pair was removed as
                // unsupported.
                CleanCutElementsFromDublicatesAndNotSupportedElements(_readPairs, ref notSupportedHostElements);

                if (!CutOpeningLogUtility.ShowLoggerFromReadHTML(null,_readPairs.Count, notSupportedHostElements, ConfigAppDomain.GetComponentName()))
                {
                    return false;
                }

                if (!_itemsNotInModel.IsNullOrEmpty())
                {
                    string report = "";
                    // Missing pairs are still in _readPairs at this point, so equal counts mean no
                    // read pair was found. Example: 3 read and 3 missing shows the all-missing
                    // warning; 3 read and 1 missing shows the other message with the count 1.
                    if (_itemsNotInModel.Count == _readPairs.Count)
                    {
                        report = Tallenex.Mui.Localization.GetString("messageAllHtmlElementsMissing");
                        MessageBox.Show(report, ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else
                    {
                        report = String.Format(Tallenex.Mui.Localization.GetString("messageSomeElementsMissing"), _itemsNotInModel.Count);
                        MessageBox.Show(report, ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentName(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    // Removal happens after the message because the count comparison above needs
                    // the list before the missing pairs are taken out.
                    RemoveElements(_readPairs, _itemsNotInModel);
                }

                // GetModelData writes exclusion reasons to the shared logger through
                // WriteLineIfNeeded; the report is shown only when something was written.
                if (Common.Logger.HasEntries())
                {
                    CutOpeningLogUtility.ShowLogger(null, Localization.GetString("messageExcludedElemenetsFoundReport"), ConfigAppDomain.GetComponentName());
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// For each pair, a joined opening is replaced by its lowest-level openings, the cutting
        /// element is resolved, and each sub-pair is classified as missing, unsupported or invalid,
        /// or gets its location line and sizes. Removals are collected during the loop and applied
        /// after it, because removing from a list while a foreach runs over it throws. Missing
        /// pairs are not removed here; they go to _itemsNotInModel for the caller.
        /// </summary>
        public void GetModelData(ref List<ElementPair> elementPairsToAnalyze)
        {
            List<ElementPair> notSupportedRemoveElements = new List<ElementPair>();
            List<ElementPair> invalidPairRemoveElements = new List<ElementPair>();

            // IFC elements are collected lazily, at most once per call, and only when an IFC
            // cutting element cannot be resolved otherwise.
            List<Element> ifcElements = null;
            foreach (ElementPair elementPair in elementPairsToAnalyze)
            {
                // Declared once per outer pair and overwritten only by the Line branches, so a
                // spline or unknown curve type leaves the value it already had.
                bool isValidPair = true;


                if (elementPair != null)
                {
                    // A plain pair is wrapped in a one-item list so plain and joined pairs go
                    // through the same loop.
                    List<ElementPair> linearPairsForTrigonometry = new List<ElementPair>() { elementPair };

                    if (ElementPair.IsOpeningJoined(elementPair))
                    {
                        // When a joined pair has no lowest-level openings, the pair itself is
                        // processed as a single opening.
                        List<ElementPair> joinedPairs = ElementPair.GetLowestLevelOpenings(elementPair);
                        if (!joinedPairs.IsNullOrEmpty())
                        {
                            linearPairsForTrigonometry = joinedPairs;// We need only linear openings for further computing
                        }
                    }


                    foreach (var ePair in linearPairsForTrigonometry)
                    {
                        Element oElement = null;
                        // Resolution order: an element already set on the pair, then
                        // DocManager.GetPipe, then a match of the stored IFC GUID against the
                        // IFC_GUID parameter of the IFC elements.
                        if (ePair.CuttingElement.oElement != null)
                        {
                            oElement = ePair.CuttingElement.oElement;
                        }
                        else
                        {
                            oElement = DocManager.GetPipe(ePair);
                        }

                        if (oElement == null && ePair.CuttingElement.IsIFCElement)
                        {
                            if (ifcElements == null)
                            {
                                ifcElements = DocManager.GetIfcElements();
                            }
                            try
                            {
                                // First throws when nothing matches; the exception is caught,
                                // oElement stays null and the pair is recorded as missing below.
                                oElement = ifcElements.First(x => ParameterUtils.GetParameterValueString(x, BuiltInParameter.IFC_GUID) == ePair.CuttingElement.IFC_GUID);
                            }
                            catch { }
                        }

                        if (oElement == null)
                        {
                            _itemsNotInModel.Add(ePair);
                            continue;
                        }
                        // Element types rejected by ElementChecker are collected for removal and
                        // excluded from all geometry work.
                        if (!ElementChecker.IsTypeSupported(oElement))
                        {
                            notSupportedRemoveElements.Add(ePair);
                            continue;
                        }
                        // The resolved element is cached on the pair so AddData4LocationCurveLine
                        // and FillDimmensionsAndElementForm can read it; the GUID is refreshed in
                        // every case.
                        if (ePair.CuttingElement.oElement == null)
                        {
                            ePair.CuttingElement.oElement = oElement;
                        }
                        ePair.CuttingElement.GUID = oElement.UniqueId;
                        // Pairs for which IsElementIFCElement returns true are treated as
                        // unsupported and removed together with the rejected types.
                        bool isIFCElement = ElementPair.IsElementIFCElement(oElement, ePair);
                        if (isIFCElement)
                        {
                            notSupportedRemoveElements.Add(ePair);
                            continue;
                        }
                        try
                        {
                            // A failure while reading insulation leaves the pair's previous
                            // InsulationThickness in place.
                            double thkForInsullationApiUnits = 0;
                            CommonOpening.GetInsullationThicknessApiUnits(oElement, out thkForInsullationApiUnits);
                            ePair.CuttingElement.InsulationThickness = thkForInsullationApiUnits; 
                        }
                        catch { }

                        GlobalParametersOpenings.ExcludeReason excludeReason = GlobalParametersOpenings.ExcludeReason.NotExcluded;

                        // Model elements take their geometry from a LocationCurve: a Line runs the
                        // full transform, intersection and sizing path, a HermiteSpline only
                        // stores spline data and sizes, and any other curve type leaves the pair
                        // unchanged and still valid.
                        if (!ePair.CuttingElement.IsIFCElement)
                        {
                            if (oElement.Location != null && oElement.Location is LocationCurve)
                            {
                                var locationCurve = (LocationCurve)oElement.Location;

                                if (locationCurve.Curve != null)
                                {
                                    if (locationCurve.Curve is Line)
                                    {
                                        isValidPair = AddData4LocationCurveLine((Line)locationCurve.Curve, ePair, ref excludeReason);
                                        // WriteLineIfNeeded receives the reason set by
                                        // CheckIntersections so the excluded-elements report shown
                                        // by AnalyzeHtmlData can list this element.
                                        CutOpeningLogUtility.WriteLineIfNeeded(excludeReason, oElement);
                                    }
                                    else if (locationCurve.Curve is HermiteSpline)
                                    {
                                        HermiteSpline hermiteSpline = (HermiteSpline)locationCurve.Curve;
                                        AddData4LocationCurveHermiteSpline(hermiteSpline, ePair);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // IFC cutting elements use a line built from the location points
                            // stored in their IFC data instead of the element's own location; when
                            // no line can be built the pair stays valid without a location.
                            Line location = ePair.CuttingElement.IFCElementData.LocationPoints.ToLinePositiveZ(DocManager.CurrentProjectDocument);
                            if (location != null)
                            {
                                isValidPair = AddData4LocationCurveLine(location, ePair, ref excludeReason);
                                CutOpeningLogUtility.WriteLineIfNeeded(excludeReason, oElement);
                            }

                        }

                        // An invalid pair is collected for removal; its entry in InsertedPairs, if
                        // any, is not touched.
                        if (!isValidPair)
                        {

                            invalidPairRemoveElements.Add(ePair);
                            continue;
                        }
                    }

                }
            }

            // Invalid pairs are removed before unsupported ones; RemoveElements ignores pairs that
            // are not in the list, such as sub-openings of joined pairs.
            RemoveElements(elementPairsToAnalyze, invalidPairRemoveElements);
            RemoveElements(elementPairsToAnalyze, notSupportedRemoveElements);

        }

        /// <summary>
        /// List.Remove takes out only the first equal entry for each item, and items absent from
        /// the list are ignored; null items are skipped.
        /// </summary>
        public void RemoveElements(List<ElementPair> elementPairs, List<ElementPair> deletePairs)
        {
            foreach (var element in deletePairs)
            {
                if (element != null)
                {
                    elementPairs.Remove(element);
                }
            }
        }

        /// <summary>
        /// Looks up two link transforms in AllDocumentsInfo: one for the cutting element's document
        /// and one for the host's document. The endpoints and any MEP width/height vectors are
        /// mapped into the host's frame and stored on the pair. CheckIntersections then validates
        /// the line against the host and may lengthen it, and sizes are filled only for a valid
        /// pair. Returns the validity, with excludeReason set by CheckIntersections.
        /// </summary>
        private bool AddData4LocationCurveLine(Line oLine, ElementPair oElementPair,ref GlobalParametersOpenings.ExcludeReason excludeReason)
        {
            bool isValidPair=true;
            Transform fromHostToCurrent = null;
            Transform fromCurrentToGlobal = null;

            XYZ p0 = LineUtils.GetEndPoint(oLine, 0);
            XYZ p1 = LineUtils.GetEndPoint(oLine, 1);

            if (DocManager.CurrentProjectDocument != null)
            {
                Autodesk.Revit.DB.Instance currentElementDocInstance = null;
                // The cutting element must already be resolved; GetModelData sets it before
                // calling here. Without document info or a document title no transform is applied.
                if(DocManager.AllDocumentsInfo != null && oElementPair.CuttingElement.oElement.Document != null && !String.IsNullOrWhiteSpace(oElementPair.CuttingElement.oElement.Document.Title))
                {
                    foreach(DocumentInfo docInfo in DocManager.AllDocumentsInfo)
                    {
                        // The host transform is taken from the linked document whose file name
                        // matches the host's file name and that contains an element with the
                        // host's Id. Element Ids can repeat across documents, so the Id alone is
                        // not enough.
                        if(oElementPair.HostElement != null && !String.IsNullOrEmpty(oElementPair.HostElement.RvtFileName) && docInfo.document != null && docInfo.instance != null && fromHostToCurrent == null
                            && String.Equals(System.IO.Path.GetFileNameWithoutExtension(oElementPair.HostElement.RvtFileName), System.IO.Path.GetFileNameWithoutExtension(docInfo.documentTitle), StringComparison.OrdinalIgnoreCase))
                        {
                            Element hostEl = CollectorUtils.GetElement(docInfo.document, oElementPair.HostElement.Id);
                            if(hostEl != null)
                            {
                                // The host transform is taken at most once, because the condition
                                // above requires fromHostToCurrent to still be null.
                                fromHostToCurrent = docInfo.instance.GetTransform();
                            }
                        }

                        // The cutting element's link is matched by document title, ignoring case.
                        // The first match is kept, and the loop stops only once both the link
                        // and the host transform are found.
                        if(currentElementDocInstance == null && docInfo.instance != null && oElementPair.CuttingElement.oElement.Document.Title.ToLower() == docInfo.documentTitle.ToLower())
                        {
                            currentElementDocInstance = docInfo.instance;
                        }
                        if(currentElementDocInstance != null && fromHostToCurrent != null)
                        {
                            break;
                        }
                    }
                }

                // When no entry with a link instance matches the cutting element's document, the
                // points stay in that document's own coordinates.
                if(currentElementDocInstance != null)
                {
                    Transform t = currentElementDocInstance.GetTransform();
                    // A transform without an origin is ignored and treated like no link.
                    if(t != null && t.Origin != null)
                    {
                        fromCurrentToGlobal = t;
                    }
                }
            }

            if(fromCurrentToGlobal != null)
            {
                // Points are first taken out of the cutting element's link frame with its
                // transform, then into the host document's frame with the inverse host
                // transform. Swapping the two steps gives different coordinates under rotation.
                p0 = fromCurrentToGlobal.OfPoint(p0);
                p1 = fromCurrentToGlobal.OfPoint(p1);
            }

            if(fromHostToCurrent != null)
            {
                // Example with translation only: cutting link placed at offset (10,0,0), host link
                // at (4,0,0). Endpoint (1,0,0) becomes (11,0,0) in the current document and
                // (7,0,0) in the host's frame. When the host is not in a matching link, no inverse
                // is applied.
                p0 = fromHostToCurrent.Inverse.OfPoint(p0);
                p1 = fromHostToCurrent.Inverse.OfPoint(p1);
            }


            // The stored line is the input for CheckIntersections, which reads it back and may
            // replace both endpoints with lengthened ones.
            oElementPair.CuttingElement.LocationLine = new LinePoints(p0, p1);

            // Only MEP curves get width and height vectors. OfVector applies rotation but no
            // translation, so the vectors go through the same two steps as the points without
            // being offset.
            if(oElementPair.CuttingElement.oElement != null && oElementPair.CuttingElement.oElement is MEPCurve)
            {
                InsertElements.InsertElements.MepCurveWHVectors mepCurveWHVectors = InsertElements.InsertElements.MepCurveWidthHeightVectors.GetMepCurveWHVectorsByPositiveDirection(oElementPair.CuttingElement.oElement);
                // Both vectors must be present; otherwise the pair keeps its earlier vectors.
                if(mepCurveWHVectors != null && mepCurveWHVectors.WidthVector != null && mepCurveWHVectors.HeigthVector != null)
                {
                    if(fromCurrentToGlobal != null)
                    {
                        mepCurveWHVectors.WidthVector = fromCurrentToGlobal.OfVector(mepCurveWHVectors.WidthVector);
                        mepCurveWHVectors.HeigthVector = fromCurrentToGlobal.OfVector(mepCurveWHVectors.HeigthVector);
                    }

                    if(fromHostToCurrent != null)
                    {
                        mepCurveWHVectors.WidthVector = fromHostToCurrent.Inverse.OfVector(mepCurveWHVectors.WidthVector);
                        mepCurveWHVectors.HeigthVector = fromHostToCurrent.Inverse.OfVector(mepCurveWHVectors.HeigthVector);
                    }

                    oElementPair.WidthVector = new XYZPoint(mepCurveWHVectors.WidthVector);
                    oElementPair.HeightVector = new XYZPoint(mepCurveWHVectors.HeigthVector);
                }
            }

            // Runs after the location line is stored, because the check reads the line from the
            // pair and may overwrite it.
            isValidPair = CheckIntersections(ref oElementPair, ref excludeReason);

            if (isValidPair)
            {
                // Sizes are read only for valid pairs, so excluded pairs keep their previous shape
                // and dimensions.
                FillDimmensionsAndElementForm(oElementPair);
            }
            return isValidPair;
        }

        /// <summary>
        /// Picks the opening shape and sizes. An outer diameter means round: inner diameter or 0,
        /// with wall thickness (outer − inner) / 2. Example: 110 outer and 100 inner give 5.
        /// Without an outer diameter, a rectangle needs width, height and duct sheet thickness;
        /// cable trays and ducts need only width and height, with thickness 0. Dim1 takes the
        /// height and Dim2 the width, as an imported opening's. Anything else leaves the shape and
        /// sizes untouched.
        /// </summary>
        private void FillDimmensionsAndElementForm(ElementPair oElementPair)
        {
            if (!oElementPair.CuttingElement.IsIFCElement)
            {
                double? pipeOuterDiameter = null;
                double? pipeInnerDiameter = null;
                pipeOuterDiameter = CutDocumentManager.GetPipeOuterDiameter(oElementPair.CuttingElement.oElement);
                pipeInnerDiameter = CutDocumentManager.GetPipeInnerDiameter(oElementPair.CuttingElement.oElement);

                if (!pipeOuterDiameter.HasValue)
                {
                    // Width and height each fall back from the generic parameter to the MEP curve
                    // parameter; the as-cast turns a missing or non-double value into null.
                    double? width = (oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.GENERIC_WIDTH) ?? oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_CURVE_WIDTH_PARAM)) as double?;
                    double? height = (oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.GENERIC_HEIGHT) ?? oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM)) as double?;
                    // Cable-tray parameters are read only when both generic (or duct) width and
                    // height are missing.
                    if (width == null && height == null && oElementPair.CuttingElement.oElement is CableTray)
                    {
                        width = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_CABLETRAY_WIDTH_PARAM) as double?;
                        height = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_CABLETRAY_HEIGHT_PARAM) as double?;
                    }
                    // A present duct sheet thickness takes the first rectangle branch; without it
                    // only cable trays and ducts with both sizes become rectangles with thickness
                    // 0.
                    var thicknessFromDuct = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_DUCT_SHEET_THICKNESS) as double?;

                    if (width.HasValue && height.HasValue && thicknessFromDuct.HasValue)
                    {
                        oElementPair.ElementForm = OpeningShape.Rectangle;
                        oElementPair.CurrentElementForm = oElementPair.ElementForm;
                        oElementPair.Dimentions = new DimensionsInfo(height, width, thicknessFromDuct);
                    }
                    else if (width.HasValue && height.HasValue && (oElementPair.CuttingElement.oElement is CableTray || oElementPair.CuttingElement.oElement is Autodesk.Revit.DB.Mechanical.Duct))
                    {
                        oElementPair.ElementForm = OpeningShape.Rectangle;
                        oElementPair.CurrentElementForm = oElementPair.ElementForm;
                        oElementPair.Dimentions = new DimensionsInfo(height, width, 0);

                    }
                                        
                }
                else
                {
                    oElementPair.ElementForm = OpeningShape.Round;
                    oElementPair.CurrentElementForm = oElementPair.ElementForm;
                    double thickness = 0;
                    // Without an inner diameter the thickness stays 0 and the inner diameter is
                    // stored as 0.
                    if (pipeInnerDiameter.HasValue)
                    {
                        thickness = (pipeOuterDiameter.Value - pipeInnerDiameter.Value) / 2;
                    }
                    else
                    {
                        pipeInnerDiameter = 0;
                    }

                    oElementPair.Dimentions = new DimensionsInfo(pipeOuterDiameter, pipeInnerDiameter, thickness);
                }
            }
            else
            {

                // Any IFC shape other than Rectangular is treated as round; the sizes come
                // straight from the IFC data.
                oElementPair.ElementForm = oElementPair.CuttingElement.IFCElementData.Shape != ZenneNia.Extentions.Common.StorageClasses.Shape.Rectangular ? OpeningShape.Round : OpeningShape.Rectangle;
                oElementPair.CurrentElementForm = oElementPair.ElementForm;
                oElementPair.Dimentions = DimensionsInfo.InitDimentions(oElementPair.CuttingElement.IFCElementData);
            }

        }

        /// <summary>
        /// Acts only for elements of one fixed category id and leaves others unchanged. It stores
        /// the spline, the category and sizes, but runs no intersection check. Unlike the Line
        /// path, Dim1 takes the width here, a round outer diameter is stored with 0 inner diameter
        /// and thickness, and the shape switches only between Round and Rectangle.
        /// </summary>
        private void AddData4LocationCurveHermiteSpline(HermiteSpline oHermiteSpline, ElementPair oElementPair)
        {
            if (oElementPair.CuttingElement.oElement.Category.Id.IntegerValue == -2008020)
            {
                oElementPair.CuttingElement.HermiteSpline = new HermiteSplineLine(oHermiteSpline);
                if (oElementPair.CuttingElement.oElement.Category != null)
                {
                    oElementPair.CuttingElement.Category = new CategoryInfo(oElementPair.CuttingElement.oElement);
                }

                double? pipeOuterDiameter = new double?();
                pipeOuterDiameter = CutDocumentManager.GetPipeOuterDiameter(oElementPair.CuttingElement.oElement);

                if (!pipeOuterDiameter.HasValue)
                {
                    double? width = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.GENERIC_WIDTH) as double?;
                    double? height = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.GENERIC_HEIGHT) as double?;
                    var thicknessFromDuct = oElementPair.CuttingElement.oElement.GetParameterValue(BuiltInParameter.RBS_DUCT_SHEET_THICKNESS) as double?;

                    if (width.HasValue && height.HasValue && thicknessFromDuct.HasValue)
                    {
                        // Only a Round form is switched to Rectangle here; any other existing form
                        // is kept.
                        if (oElementPair.ElementForm == OpeningShape.Round) { oElementPair.ElementForm = OpeningShape.Rectangle; };

                        oElementPair.Dimentions = new DimensionsInfo(width, height, thicknessFromDuct);
                    }
                }
                else
                {
                    if (oElementPair.ElementForm == OpeningShape.Rectangle) { oElementPair.ElementForm = OpeningShape.Round; };
                    oElementPair.Dimentions = new DimensionsInfo(pipeOuterDiameter, 0, 0);
                }
            }
        }

        /// <summary>
        /// Runs checks in a fixed order and stops at the first failure, setting excludeReason and
        /// returning false: horizontal host with a non-vertical line, face wall, line collinear
        /// with the host's location curve, beam-like hosts without planar outer faces, and any
        /// non-planar face hit. With no host only NotSupportedHost is set and the result stays
        /// true.
        /// </summary>
        private bool CheckIntersections(ref ElementPair oElementPair,ref GlobalParametersOpenings.ExcludeReason excludeReason)
        {
            bool isValidPair = true;
            List<Face> listOfFaces = null;

            XYZ p0 = oElementPair.CuttingElement.LocationLine.P0.XYZ;
            XYZ p1 = oElementPair.CuttingElement.LocationLine.P1.XYZ;

            Line line = LineUtils.NewLine(p0, p1);

            Element host = DocManager.GetHost(oElementPair);
            bool locationLineLengthen = true;
            if (host != null)
            {
                // Hosts of a horizontal category, as ElementChecker defines it, accept only
                // vertical cutting lines.
                if (ElementChecker.IsHostHorizontalCategory(host) && !line.GetVectorOfCurve().IsVertical())
                {
                    excludeReason = GlobalParametersOpenings.ExcludeReason.IntersectingHorizontalHostNotVertical; 
                    return false; ;
                }

                // Collinearity is computed before the face-wall test but reported only after it,
                // so a face wall always gets HostIsFaceWall.
                isValidPair = !CurveUtils.IsCollinearCurves(line, host.GetLocationCurveCurve());

                
                if (host is FaceWall)
                {
                    excludeReason = GlobalParametersOpenings.ExcludeReason.HostIsFaceWall;
                    return false;
                }
                if (!isValidPair)
                {
                    excludeReason = GlobalParametersOpenings.ExcludeReason.ParallelToLocationLine;
                    return false;
                }

                bool fullIntersect = false;
                // FindIntersectionsMethod also fills listOfFaces with the faces it hit, which the
                // ruled-face test near the end of this method reads.
                List<XYZ> intersections = FindIntersection.FindIntersectionsMethod(line, host, ref listOfFaces, DocManager.UiApp);
                if (!GlobalParametersOpenings.predefinedColumnCategoriesToCut().Contains(host.Category.Id.IntegerValue))
                {
                    // For non-column hosts a single hit means the line ends inside the host. The
                    // line is lengthened by 100 at both ends and intersected again; with two hits,
                    // the original endpoints are lengthened by the distance between the hits plus
                    // 2. Example: hits 0.8 apart lengthen each end by 2.8.
                    if (intersections != null && intersections.Count == 1)
                    {
                        if (locationLineLengthen)
                        {
                            LineUtils.LengthenLine(ref p0, ref p1, 100, 100);
                            line = LineUtils.NewLine(p0, p1);
                            intersections = FindIntersection.FindIntersectionsMethod(line, host, ref listOfFaces, DocManager.UiApp);
                            if (intersections != null && intersections.Count == 2)
                            {
                                XYZ p1Intersection = intersections[0];
                                XYZ p2Intersection = intersections[1];
                                double distanceBetweenP1P2 = p1Intersection.DistanceTo(p2Intersection) + 2;//For margin
                                // The lengthening starts again from the stored endpoints, not from
                                // the 100-unit line used for probing.
                                p0 = oElementPair.CuttingElement.LocationLine.P0.XYZ;
                                p1 = oElementPair.CuttingElement.LocationLine.P1.XYZ;
                                LineUtils.LengthenLine(ref p0, ref p1, distanceBetweenP1P2, distanceBetweenP1P2);
                                oElementPair.CuttingElement.LocationLine.P0 = new XYZPoint(p0);
                                oElementPair.CuttingElement.LocationLine.P1 = new XYZPoint(p1);
                                // The pair is marked as not fully intersecting whenever its line
                                // was lengthened here.
                                oElementPair.FullIntersect = fullIntersect;
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                }

                try
                {
                    XYZ startPoint = oElementPair.CuttingElement.LocationLine.P0.XYZ;
                    XYZ endPoint = oElementPair.CuttingElement.LocationLine.P1.XYZ;

                    // Built from p0 and p1, which hold the lengthened endpoints when lengthening
                    // happened and the original endpoints otherwise.
                    Line locationLine = LineUtils.NewLine(p0, p1);

                    // Hosts in the predefined column categories use the beam helpers: a line
                    // collinear with the beam's location line is excluded, and otherwise exactly
                    // two outer intersections and two outer faces are required, all planar.
                    if (GlobalParametersOpenings.predefinedColumnCategoriesToCut().Contains(host.Category.Id.IntegerValue))
                    {
                        if (CommonForPROandSimple.CheckLocationLineColinearityWithBeamLocationLine(locationLine, host))
                        {
                            excludeReason = GlobalParametersOpenings.ExcludeReason.ParallelToLocationLine;
                            return false;
                        }
                        else
                        {
                            List<XYZ> outerIntersections = new List<XYZ>();
                            List<Tuple<Face, Transform>> outerFaces = new List<Tuple<Face, Transform>>();
                            CommonForPROandSimple.GetOuterIntersectionDataFromBeam(DocManager.UiApp, host, locationLine, ref outerIntersections, ref outerFaces);
                            if (outerIntersections != null && outerIntersections.Count == 2
                                && outerFaces != null && outerFaces.Count == 2)
                            {
                                foreach (var outterFaces in outerFaces)
                                {
                                    if (outterFaces.Item1 != null && !(outterFaces.Item1 is PlanarFace))
                                    {
                                        excludeReason = GlobalParametersOpenings.ExcludeReason.IntersectingCylindrical;
                                        return false;
                                    }
                                }
                            }
                            else
                            {
                                // When the outer intersections are not found, the pair is excluded
                                // with IntersectionNotFoundForLocationLine.
                                if(!fullIntersect)
                                {
                                    excludeReason = GlobalParametersOpenings.ExcludeReason.IntersectionNotFoundForLocationLine;
                                    return false;
                                }

                            }
                        }
                    }

                    if (host is Wall)
                    {
                        // The collinearity test is repeated for walls with the current line, which
                        // may differ from the line used at the top after lengthening.
                        isValidPair = !CurveUtils.IsCollinearCurves(line, host.GetLocationCurveCurve());

                        if (!isValidPair)
                        {
                            excludeReason = GlobalParametersOpenings.ExcludeReason.ParallelToLocationLine;
                            return false;
                        }
                        List<XYZ> outSideIntersections = FindIntersection.FindIntersectionsMethod(line, host, ref listOfFaces, DocManager.UiApp);
                        // When the LIGHT flag is off and fewer than two face hits were found,
                        // FindOpeningInsertionData is given the chance to fill the hits and faces
                        // itself.
                        if (!GlobalParametersOpenings.LIGHT)//Custome for SuperLightLight host face intersection
                        {
                            if (outSideIntersections == null || (outSideIntersections != null && (outSideIntersections.Count == 0 || outSideIntersections.Count == 1)))

                                CommonForPROandSimple.FindOpeningInsertionData(host, ref listOfFaces, LineUtils.NewLine(p0, p1), ref outSideIntersections);
                        }
                        if (outSideIntersections != null && outSideIntersections.Count == 2)
                        {
                            Wall wall = host as Wall;

                            double sum = 0;
                            foreach (CompoundStructureLayer structureLayer in wall.WallType.GetCompoundStructure().GetLayers())
                            {
                                if (structureLayer != default(CompoundStructureLayer))
                                {
                                    sum += structureLayer.Width;
                                }
                            }
                        }
                        else
                        {
                            // Without two hits, collinearity is checked once more so a parallel
                            // line is reported as ParallelToLocationLine.
                            isValidPair = !CurveUtils.IsCollinearCurves(line, host.GetLocationCurveCurve());
                            if (!isValidPair)
                            {
                                excludeReason = GlobalParametersOpenings.ExcludeReason.ParallelToLocationLine;
                                return false;
                            }
                        }
                    }

                    try
                    {
                        // For hosts outside the column categories, any non-planar face hit by the
                        // line excludes the pair as a ruled-face intersection.
                        if (!GlobalParametersOpenings.predefinedColumnCategoriesToCut().Contains(host.Category.Id.IntegerValue) && listOfFaces != null && listOfFaces.Count > 0)
                        {
                            if (listOfFaces.Any(x => !(x is PlanarFace)))
                            {
                                excludeReason = GlobalParametersOpenings.ExcludeReason.IntersectingRuledFace;
                                return false;
                            }
                        }
                    }
                    catch { }
                }
                catch { }
            }
            else
            {
                excludeReason = GlobalParametersOpenings.ExcludeReason.NotSupportedHost;
            }
            return isValidPair;
        }

       

        /// <summary>
        /// Runs in two passes. First, pairs repeating an earlier cutting-element Id and host Id
        /// combination are removed, keeping the first. Example: (5,10), (5,11), (5,10) leaves the
        /// first two. Then pairs whose host is in the structural foundation category but is not a
        /// Floor are removed; hosts of other categories stay. The flag is only ever set to true,
        /// never cleared.
        /// </summary>
        public void CleanCutElementsFromDublicatesAndNotSupportedElements(List<ElementPair> elementPairsForCheck,ref bool notSupportedHostElements)
        {
            // Maps each cutting-element Id to the host Ids already seen with it.
            Dictionary<int, List<int>> hostCuttingGroupVector = new Dictionary<int, List<int>>(); 
            List<ElementPair> deletePairsDublicates = new List<ElementPair>();
            foreach (ElementPair elementPair in elementPairsForCheck)
            {
                if (!hostCuttingGroupVector.ContainsKey(elementPair.CuttingElement.Id))
                {
                    hostCuttingGroupVector.Add(elementPair.CuttingElement.Id, new List<int>() { elementPair.HostElement.Id });
                }
                else
                {
                    bool isValidHost = true;
                    // A linear scan is enough because each cutting element usually has few hosts.
                    foreach(var hostId in hostCuttingGroupVector[elementPair.CuttingElement.Id])
                    {
                        if (hostId == elementPair.HostElement.Id)
                        {
                            deletePairsDublicates.Add(elementPair);
                            isValidHost = false;
                            break;
                        }
                    }
                    
                    if (isValidHost)
                    {
                        hostCuttingGroupVector[elementPair.CuttingElement.Id].Add(elementPair.HostElement.Id);
                    }
                }
            }

            RemoveElements(elementPairsForCheck, deletePairsDublicates);

            List<ElementPair> removeUnsupported = new List<ElementPair>();
            foreach (var element in elementPairsForCheck)
            {
                // Hosts that cannot be resolved, or whose category check throws, are kept.
                var host = DocManager.GetHost(element);
                try
                {
                    if (host != null)
                    {
                        if (host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls
                           || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors
                           || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs
                           || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Ceilings
                           || host.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation
                           )
                        {
                            if (host.Category.Id.IntegerValue == (int)(BuiltInCategory.OST_StructuralFoundation) && !(host is Floor)
                               )
                            {
                                removeUnsupported.Add(element);
                            }
                        }
                    }
                }
                catch { }
            }

            // The count is compared before removal, so the flag means every pair left after
            // deduplication had an unsupported host.
            if (!removeUnsupported.IsNullOrEmpty() && !elementPairsForCheck.IsNullOrEmpty() && removeUnsupported.Count == elementPairsForCheck.Count)
            {
                notSupportedHostElements = true;
            }

            RemoveElements(elementPairsForCheck, removeUnsupported);

        }

        /// <summary>
        /// Resolves elements for ReadPairs and returns two ElementInfoCS entries for each pair
        /// whose host element resolved: the cutting-element info first, then the host info, both
        /// with the pair as AdditionalData. Pairs without a resolved host are skipped. Any
        /// exception ends the loop and returns the entries built so far.
        /// </summary>
        public List<ElementInfoCS> AnalyzeReadPairsFromXML(ref List<ParameterInfo> exportedParameters)
        {
            List<ElementInfoCS> elements = new List<ElementInfoCS>();
            try
            {
                if (!ReadPairs.IsNullOrEmpty())
                {
                    CollectElementsForElementPairs(ReadPairs);
                    foreach (var eP in ReadPairs)
                    {
                        if (eP.HostElement != null && eP.HostElement.oElement != null)
                        {
                            var info = new ElementInfoCS(eP.HostElement.oElement, true);
                            info.AdditionalData = eP;
                            info.AdditionalElement = eP.HostElement;

                            // When the cutting element is missing, an empty info is filled from
                            // the grouping parameters stored on the pair, and its export
                            // parameters are merged into exportedParameters, skipping any for
                            // which IsEqual finds an existing match.
                            ElementInfoCS info1 = (eP.CuttingElement.oElement == null) ? new ElementInfoCS() : new ElementInfoCS(eP.CuttingElement.oElement, true);
                            if (eP.CuttingElement.oElement == null)
                            {
                                eP.CuttingElement.AssignBidGroupingParametersForElementInfoCS(info1);

                                if (!eP.CuttingElement.ExportParameters.IsNullOrEmpty())
                                {
                                    foreach (var exportedPI in eP.CuttingElement.ExportParameters)
                                    {
                                        if (!exportedParameters.Any(pI => pI.IsEqual(exportedPI)))
                                        {
                                            exportedParameters.Add(exportedPI);
                                        }
                                    }
                                }
                            }


                            //Assign shared parameter associated file
                            if (eP.MarkingParameter != null && !InputOutputUtilities.FileExists(eP.MarkingParameter.SharedParametersFilePath))
                            {
                                eP.MarkingParameter.SharedParametersFilePath = ApplicationData.GetFileName(GlobalParametersOpenings.File_T4R_Cut_Opening_SharedParameters);
                            }

                            if (eP.ElevationParameter != null && !InputOutputUtilities.FileExists(eP.ElevationParameter.SharedParametersFilePath))
                            {
                                eP.ElevationParameter.SharedParametersFilePath = ApplicationData.GetFileName(GlobalParametersOpenings.File_T4R_Cut_Opening_SharedParameters);
                            }

                            if (eP.ShapeParameter != null && !InputOutputUtilities.FileExists(eP.ShapeParameter.SharedParametersFilePath))
                            {
                                eP.ShapeParameter.SharedParametersFilePath = ApplicationData.GetFileName(GlobalParametersOpenings.File_T4R_Cut_Opening_SharedParameters);
                            }

                            info1.AdditionalData = eP;
                            info1.AdditionalElement = eP.CuttingElement;
                            elements.Add(info1);
                            elements.Add(info);
                        }

                    }
                }
            }
            catch { }

            return elements;

        }

        /// <summary>
        /// Resolves the host and cutting elements of the given pairs through DocManager; any
        /// exception is caught and ignored.
        /// </summary>
        public void CollectElementsForElementPairs(List<ElementPair> elementPairs)
        {
            try
            {
                DocManager.CollectElementsForOpeningElementPairs(elementPairs);
            }
            catch { }
        }

        /// <summary>
        /// Asks each pair to compare itself with the model through DocManager; the revision flag is
        /// passed on unchanged to FindChanges.
        /// </summary>
        public void DefineElementChanges(List<ElementPair> elementPairs, bool revision = false)
        {
            if (!elementPairs.IsNullOrEmpty())
            {
                elementPairs.ForEach(x => x.FindChanges(this.DocManager, revision));
            }
        }

        /// <summary>
        /// UpdateElementPairEntries receives the list by ref, so the result is assigned back to
        /// InsertedPairs even when that method replaces the list; exceptions leave InsertedPairs as
        /// it was.
        /// </summary>
        public void UpdateInsertedElementPairs(List<ElementPair> updatedPairs)
        {
            try
            {
                List<ElementPair> insertedPairs = this.InsertedPairs;
                ElementPairCollection.UpdateElementPairEntries(updatedPairs, ref insertedPairs);
                this.InsertedPairs = insertedPairs;

            }
            catch { }
        }

        /// <summary>
        /// Opens the family symbol picker limited to the Windows category; returns null when the
        /// user interaction or lookup throws.
        /// </summary>
        public static FamilySymbol PromptToSelectFamilySymbolForStructuralOpening(UIApplication uiApp)
        {
            try
            {
                CategoryBrowserController _categoryBrowserController = new CategoryBrowserController();
                return FamilySymbolSelectionUtils.PromptUserToSelectFamilySymbolOpening(uiApp, BuiltInCategory.OST_Windows, Localization.GetString("globalCaptionSelectOpeningType"), _categoryBrowserController);
            }
            catch { }

            return null;

        }
        #endregion

        #region Structural Openings extraction
        /// <summary>
        /// The structural counterpart of ExtractExistingPairsFromDocument: pairs whose window or
        /// door no longer exists are dropped and the stored data is rewritten. The result is
        /// returned instead of assigned, and may be null or empty.
        /// </summary>
        public List<ElementPair> ExtractExistingStructuralPairsFromDocument()
        {
            List<ElementPair> existingOpenings = StructuralElementPairCollection.ReadElementPairCollectionForDocument(_docManager.CurrentProjectDocument);
            if (!existingOpenings.IsNullOrEmpty())
            {
                int checkCount = existingOpenings
                    .RemoveAll(x => DocManager.GetWindowDoor(x) == null);
                if (checkCount > 0)
                {
                    ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor.ExecuteTaskModalOrModless(() => UpdateStructuralOpeningPersistance(existingOpenings), ModelessDomainName);
                }
            }
            return existingOpenings;
        }

        /// <summary>
        /// Same transaction pattern as UpdateOpeningPersistance, writing to the structural
        /// collection; exceptions are caught and ignored.
        /// </summary>
        public void UpdateStructuralOpeningPersistance(List<ElementPair> pairs)
        {
            try
            {
                DocManager.StartTransaction(Localization.GetString("messageUpdatingCutOpeningData"));
                StructuralElementPairCollection.SaveElementPairs(DocManager.CurrentProjectDocument, pairs);
                DocManager.CommitTransaction();
            }
            catch { }
        }

        /// <summary>
        /// Combines the structural pairs already recorded with new pairs for windows and doors not
        /// yet recorded, assigns them to InsertedPairs and returns true when there is at least one
        /// pair. It returns false when there are none or when an exception is caught.
        /// </summary>
        public bool ExtractStructuralPairs()
        {
            try
            {
                List<ElementPair> existingOpenings = ExtractExistingStructuralPairsFromDocument();
                // Normalizing to an empty list lets AddRange below append new pairs even when
                // nothing was stored.
                if (existingOpenings.IsNullOrEmptyIList())
                {
                    existingOpenings = new List<ElementPair>();
                }
                if (!existingOpenings.IsNullOrEmptyIList())
                {
                    //Not other variables matter at this point. In fact, other variables 
                    //will be populated later on when cut method proccess finds new cutting 
                    //elements for existing structural openings. 
                    _docManager.CollectElementsForStructuralOpeningElementPairs(existingOpenings);
                }
                // Windows and doors are gathered from every document in AllDocumentsInfo, linked
                // ones included, so links contribute cutting elements too.
                List<ElementAndDocumentInformation> existingDoorsWindows = CutDocumentManager.GetAllProjectNotNestedWindowsAndDoors(_docManager.AllDocumentsInfo);
                if (!existingDoorsWindows.IsNullOrEmptyIList())
                {
                    bool isExistingOpenings = !existingOpenings.IsNullOrEmptyIList();
                    bool isDorsWindows = !existingDoorsWindows.IsNullOrEmptyIList();

                    if (isExistingOpenings && isDorsWindows)
                    {
                        // Removes windows and doors already recorded as structural openings, so
                        // they are not paired a second time.
                        existingDoorsWindows = FilterOutExistingOpeningInfo(existingDoorsWindows, existingOpenings);

                    }

                    if (!existingDoorsWindows.IsNullOrEmptyIList())
                    {
                        List<ElementPair> newDoorsWindows = ExtractNonExistingStructuralOpeningPairs(existingDoorsWindows);

                        if (!newDoorsWindows.IsNullOrEmptyIList())
                        {
                            existingOpenings.AddRange(newDoorsWindows);
                        }
                    }
                }

                if (!existingOpenings.IsNullOrEmptyIList())
                {
                    this.InsertedPairs = existingOpenings;
                    return true;
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Extracts windows and doors located in other documents and find matching windows and doors located in current document. 
        /// Windows and doors in external documents are temp. Current document windows and doors are permanent and therefore used
        /// for persistency.
        /// </summary>
        /// <returns></returns>
        public List<ElementPair> ExtractNonExistingStructuralOpeningPairs(List<ElementAndDocumentInformation> doorsWindows)
        {
            List<ElementPair> structuralPairs = new List<ElementPair>();
            if (!doorsWindows.IsNullOrEmptyIList())
            {
                foreach (ElementAndDocumentInformation localWindowDoor in doorsWindows)
                {
                    try
                    {
                        // A window or door without valid built-in width and height parameters gets
                        // no pairs.
                        if (localWindowDoor != null && localWindowDoor.oElement != null && localWindowDoor.DocInfo != null && localWindowDoor.oElement.HasValidBuiltinWidthAndHeigthParameters())
                        {
                            List<PointAndElement> postions = FindValidWallsForCuttingWindow(this._docManager.CurrentProjectDocument, localWindowDoor.oElement, localWindowDoor.DocInfo.instance);
                            if (!postions.IsNullOrEmptyIList())
                            {
                                foreach (PointAndElement p in postions)
                                {
                                    try
                                    {
                                        // One pair is created for each wall position found, so a
                                        // window meeting two walls yields two pairs.
                                        ElementPair oElementPair = new ElementPair(localWindowDoor.oElement, p.Element);
                                        if (localWindowDoor.DocInfo.instance != null)
                                        {
                                            // The link instance UniqueId is recorded so
                                            // FilterOutExistingOpeningInfo can tell the same
                                            // element in different link instances apart.
                                            oElementPair.CuttingElement.LinkedDocInstancesGUID = localWindowDoor.DocInfo.instance.UniqueId;
                                        }

                                        structuralPairs.Add(oElementPair);
                                    }
                                    catch { }

                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure for one window or door is written to the debug output and the
                        // loop continues with the next.
                        DebugUtils.WriteLine(ex);
                    }
                }
            }

            return structuralPairs;
        }

        /// <summary>
        /// Maps the window's location and bounding box into the current document, widens the box
        /// for windows, and finds current-document walls inside it. It keeps walls that pass the
        /// local or linked validity test and have no matching opening, and returns each kept wall
        /// with the window point projected onto the wall's location curve. Exceptions end the
        /// search and return what was found so far.
        /// </summary>
        public static List<PointAndElement> FindValidWallsForCuttingWindow(Document currentDocument,
            Element cuttingWindow, Instance cuttingWindowDocInstance)
        {
            List<PointAndElement> intersections = new List<PointAndElement>();
            try
            {
                if (currentDocument != null && cuttingWindow != null)
                {
                    var boundingBox = cuttingWindow.get_BoundingBox(null);
                    if (boundingBox != null)
                    {
                        XYZ locationPoint = cuttingWindow.GetLocationPointPoint();
                        if (locationPoint != null)
                        {
                            Transform transform = null;
                            if (cuttingWindowDocInstance != null)
                            {
                                transform = cuttingWindowDocInstance.GetTransform();
                            }
                            // Without a link instance the points stay in the window's own
                            // coordinates, which then must be the current document's.
                            XYZ p0 = (transform != null) ? transform.OfPoint(locationPoint) : locationPoint;
                            XYZ min = (transform != null) ? transform.OfPoint(boundingBox.Min) : boundingBox.Min;
                            XYZ max = (transform != null) ? transform.OfPoint(boundingBox.Max) : boundingBox.Max;
                            // Under rotation the transformed corners need not be the lower and
                            // upper corner any more; example, a 180° turn about Z maps max (2,1,3)
                            // to (−2,−1,3) while min (0,0,0) stays put. FixBBoxMinMax is applied
                            // before the Outline is built.
                            BoundingBoxUtils.FixBBoxMinMax(ref min, ref max);

                            XYZ familyInstanceOrientation = null;
                            if (cuttingWindow is FamilyInstance)
                            {
                                familyInstanceOrientation = (cuttingWindow as FamilyInstance).FacingOrientation;
                            }



                            Outline outline = new Outline(min, max);


                            // Doors keep their plain box; windows with a known facing direction
                            // get the box widened toward the negated facing.
                            if (cuttingWindow.Category.Id.IntegerValue != (int)BuiltInCategory.OST_Doors
                                && familyInstanceOrientation != null)
                            {
                                BoundingBoxUtils.ExpandBBoxTwoTimes(ref outline,
                                    familyInstanceOrientation.Negate(),
                                    cuttingWindowDocInstance);
                            }

                            BoundingBoxIntersectsFilter filter = new BoundingBoxIntersectsFilter(outline);

                            FilteredElementCollector newColector = new FilteredElementCollector(currentDocument);

                            //Need a filterd collection of walls instead of all document collection to work faster.
                            List<Wall> walls = newColector.OfCategory(BuiltInCategory.OST_Walls).WhereElementIsNotElementType().
                                WherePasses(filter).Cast<Wall>().ToList();

                            if (!walls.IsNullOrEmptyIList())
                            {
                                // Local windows and linked windows use different wall validity
                                // tests; the linked test also receives the link instance.
                                if (transform == null)
                                {
                                    walls = CommonOpening.GetValidWallsForLocalWindow(walls, cuttingWindow);
                                }
                                else
                                {
                                    walls = CommonOpening.GetValidWallsForLinkedWindow(walls, cuttingWindowDocInstance, cuttingWindow);
                                }
                                if (!walls.IsNullOrEmpty())
                                {
                                    FilteredElementCollector existingWindows = new FilteredElementCollector(currentDocument);
                                    // Existing windows of the current document inside the same box
                                    // are passed to CheckIfExistsGoodOpening for each wall.
                                    IList<Element> existingFamilyInstances = existingWindows.OfCategory(BuiltInCategory.OST_Windows)
                                                                                             .WherePasses(filter).ToList();
                                    XYZ boundingBoxMidPoint = null; Line currentLocationLine = null;
                                    // Only local windows get the extra test that an unbound line
                                    // through the box midpoint along the facing direction actually
                                    // hits the wall.
                                    if (transform == null)
                                    {
                                        boundingBoxMidPoint = BoundingBoxUtils.GetBoundingBoxMidPoint(boundingBox);
                                        currentLocationLine = LineUtils.NewLineUnbound(boundingBoxMidPoint,
                                            (cuttingWindow as FamilyInstance).FacingOrientation);
                                    }
                                    foreach (Wall wall in walls)
                                    {
                                        if (CommonOpening.IsWallValid(wall))
                                        {
                                            if (boundingBoxMidPoint != null)
                                            {
                                                List<XYZ> isIntersecting = IntersectionUtils.FindIntersectionsMethod(currentLocationLine, wall);
                                                if (isIntersecting.Count == 0) { continue; }
                                            }
                                            //I assume that wall is valid. I.e. they have value parameter WIDHT,HIEGHT,OFFSET FLOOR.
                                            //For valid wall I check if when I will cut it by window, new opening will be inserted
                                            //If intersection is not correct - I will not cut wall by this window.
                                            if (!CommonOpening.CheckIfExistsGoodOpening(cuttingWindow, wall, existingFamilyInstances))
                                            {
                                                LocationCurve wallLC = wall.GetLocationCurve();
                                                if (wallLC != null)
                                                {
                                                    // The window location is projected onto the wall's
                                                    // location curve; a failed projection skips that
                                                    // wall.
                                                    IntersectionResult originalPosition = wallLC.Curve.Project(p0);
                                                    if (originalPosition != null && originalPosition.XYZPoint != null)
                                                    {
                                                        // The projected point, the wall and the unprojected
                                                        // window point are kept together for pair creation.
                                                        intersections.Add(new PointAndElement(originalPosition.XYZPoint, wall, p0));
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
            }
            catch { }
            return intersections;
        }


        /// <summary>
        /// Filters all windows and doors extracted from external documents. The rule is that if structural opening creation
        /// are recorded in current document, these external documents should be removed from final list. Otherwise, that
        /// It allows to prevent duplicated structural openings.
        /// </summary>
        /// <param name="localFileWindowsDoors"></param>
        /// <param name="existing"></param>
        /// <returns></returns>
        public static List<ElementAndDocumentInformation> FilterOutExistingOpeningInfo(List<ElementAndDocumentInformation> localFileWindowsDoors, List<ElementPair> existing)
        {
            List<ElementAndDocumentInformation> filtered = new List<ElementAndDocumentInformation>();

            // With nothing recorded the input list is returned as it is, null or non-window
            // entries included.
            if (existing.IsNullOrEmptyIList())
            {
                return localFileWindowsDoors;
            }

            // Entries that are null, lack an element or category, or are neither windows nor doors
            // are dropped from the result.
            foreach (ElementAndDocumentInformation el in localFileWindowsDoors)
            {
                if (el != null && el.oElement != null && el.oElement.Category != null)
                {
                    if (el.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows
                        || el.oElement.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Doors)
                    {
                        if (!existing.IsNullOrEmptyIList())
                        {
                            // A local window counts as recorded when a pair has its UniqueId as
                            // both pair GUID and cutting GUID. A linked one also needs the stored
                            // link instance GUID to match the instance's UniqueId, ignoring case.
                            // Example: one window in two instances of the same link, recorded for
                            // one instance, stays in the list for the other.
                            if (el.DocInfo.instance == null)
                            {
                                if (!existing.Any(x => x.GUID == el.oElement.UniqueId && x.CuttingElement.GUID == el.oElement.UniqueId))
                                {
                                    filtered.Add(el);
                                }
                            }
                            else
                            {
                                if (!existing.Any(x => x.GUID == el.oElement.UniqueId
                                                       && x.CuttingElement.GUID == el.oElement.UniqueId
                                                       && x.CuttingElement.LinkedDocInstancesGUID.ToLower() == el.DocInfo.instance.UniqueId.ToLower()))
                                {
                                    filtered.Add(el);
                                }
                            }
                        }
                        else
                        {
                            filtered.Add(el);
                        }
                    }
                }
            }

            return filtered;
        }

        /// <summary>
        /// Asks each structural pair to compare itself with the model through DocManager, and does
        /// nothing for a null or empty list.
        /// </summary>
        public void DefineStructuralOpeningsElementChanges(List<ElementPair> elementPairs)
        {
            if (!elementPairs.IsNullOrEmpty())
            {
                elementPairs.ForEach(x => x.FindStructuralChanges(this.DocManager));
            }
        }
        #endregion
    }
}
