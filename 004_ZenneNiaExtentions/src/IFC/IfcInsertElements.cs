/*
 * Builds native pipes or ducts from selected family instances of a pipe or duct category.
 * InsertMepCurves drives the work. It first asks whether the source elements should be deleted. It
 * then either prompts for single picks in a loop, one transaction per pick, or processes the
 * current selection inside one transaction with a progress dialog. Each element goes through
 * GetInsertElementData and then InsertMepCurve, which dispatches by category to InsertPipe or
 * InsertDuct; these pick a type by its name-derived shape, create the curve between two points,
 * and set sizes and reference level in ChangeParameters. After each commit, CheckTransaction
 * reports unit settings if Revit rolled the work back, and Configure edits the rule parameter set
 * held in ConstantsIfc.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI;

using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Utilities;

using TelveTor.Utilities;
using TelveTor.ElementUtils;
using TelveTor.Geometry;

using Tallenex.Gui.Forms;
using TelveTor.DebugUtilities;

using ML = ZenneNia.Extentions.Resources.ML;

namespace ZenneNia.Extentions.IFC
{
    /// <summary>
    /// Class for inserting IFC-elements. 
    /// </summary>
    public class IfcInsertElements
    {
        /// <summary>
        /// The UI application is kept for selection prompts; the document captured from it receives
        /// every creation, deletion and transaction.
        /// </summary>
        private Autodesk.Revit.UI.UIApplication _uiApp;
        private Document _document;

        public IfcInsertElements(Autodesk.Revit.UI.UIApplication uiApp)
        {
            this._uiApp = uiApp;
            // The active document is read once here, so this instance keeps targeting it even if
            // another document becomes active later.
            this._document = uiApp.ActiveUIDocument.Document;
        }


        //  InsertMepCurve(...)

        public Boolean InsertMepCurve(InsertElementData insertElementData)
        {
            try
            {
                Boolean result = false;
                // Only the pipe and duct categories are handled; any other category leaves the
                // result false, which the callers treat as a failure that rolls back and cancels.
                switch (insertElementData.Category)
                {
                    case BuiltInCategory.OST_PipeCurves: result = this.InsertPipe(insertElementData); break;
                    case BuiltInCategory.OST_DuctCurves: result = this.InsertDuct(insertElementData); break;
                }
                return result;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" InsertMepCurve(InsertElementData insertElementData)  ", e); }
            // Reached only after an exception has been logged, so errors look the same as a failed
            // insertion.
            return false;
        }


        //
        // Pipes
        //

        private Boolean InsertPipe(InsertElementData insertElementData)
        {
            try
            {
                // The type is chosen by the shape derived from its type name, not by its class
                // alone; the result is null when no pipe type's name maps to the requested shape.
                PipeType pipeType = this.GetPipeType(insertElementData.Shape);
                if (pipeType == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.ML.GetString(ML.Ifc.message001), MessageBoxIcon.Error, true, false);
                    return false;
                }

                // The pipe runs from Point0 to Point1; creation needs an open transaction, which
                // InsertMepCurves starts before calling in.
                Pipe pipe = this._document.Create.NewPipe(insertElementData.LocationPoints.Point0, insertElementData.LocationPoints.Point1, pipeType);
                if (pipe == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.ML.GetString(ML.Ifc.message002), MessageBoxIcon.Error, true, false);
                    return false;
                }
                // The pipe goes into an MEPCurve local because a ref parameter of type MEPCurve
                // cannot bind to a Pipe variable.
                MEPCurve mepCurve = pipe;
                // With refresh false, the size and level parameters are written without any
                // regeneration in between.
                this.ChangeParameters(ref mepCurve, insertElementData, false);

                return true;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" InsertPipe(InsertElementData insertElementData)  ", e); }
            return false;
        }


        //
        // GetPipeType(...)
        //

        private PipeType GetPipeType(Shape shape)
        {
            try
            {
                // The first type in collector order whose name maps to the shape wins, so with
                // several matching types the choice depends on that order.
                var types = CollectorUtils.GetElementTypesOfClass(this._document, typeof(PipeType));
                PipeType pipeType = null;
                foreach (Element type in types)
                {
                    PipeType t = type as PipeType;
                    if (t != null && this.GetMEPCurveTypeShape(t) == shape)
                    {
                        pipeType = t;
                        break;
                    }
                }
                return pipeType;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" GetPipeType(Shape shape)  ", e); }
            return null;
        }



        //
        // Ducts
        //

        private Boolean InsertDuct(InsertElementData insertElementData)
        {
            try
            {
                // The shape-based type lookup works the same way as for pipes, over duct types
                // instead.
                DuctType ductType = this.GetDuctType(insertElementData.Shape);
                if (ductType == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.ML.GetString(ML.Ifc.message003), MessageBoxIcon.Error, true, false);
                    return false;
                }

                Duct duct = this._document.Create.NewDuct(insertElementData.LocationPoints.Point0, insertElementData.LocationPoints.Point1, ductType);
                if (duct == null)
                {
                    MessageBoxUtilities.ShowMessage1(ML.ML.GetString(ML.Ifc.message004), MessageBoxIcon.Error, true, false);
                    return false;
                }
                MEPCurve mepCurve = duct;
                this.ChangeParameters(ref mepCurve, insertElementData, false);

                return true;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" InsertDuct(InsertElementData insertElementData)  ", e); }
            return false;
        }


        /// <summary>
        /// For a Rectangular shape, Dimention1 becomes the height and Dimention0 the width. For a
        /// Round shape, Dimention0 is written to both the curve diameter and the pipe diameter
        /// parameters, so one method serves ducts and pipes. Oval and Undefined set no size. The
        /// reference level is then aligned with the curve's start point.
        /// </summary>
        private void ChangeParameters(ref MEPCurve mepCurve, InsertElementData insertElementData, Boolean refresh = false)
        {
            try
            {
                // Regeneration before, between and after the edits happens only when refresh is
                // true; both callers in this class pass false.
                if (refresh) DocumentRefreshUtils.RegenerateWithRefreshActiveView(this._document);
                switch (insertElementData.Shape)
                {
                    case Shape.Rectangular:
                        ParameterUtils.SetParameterValue(mepCurve, BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, insertElementData.Dimention1);
                        ParameterUtils.SetParameterValue(mepCurve, BuiltInParameter.RBS_CURVE_WIDTH_PARAM, insertElementData.Dimention0);
                        break;

                    case Shape.Round:
                        ParameterUtils.SetParameterValue(mepCurve, BuiltInParameter.RBS_CURVE_DIAMETER_PARAM, insertElementData.Dimention0);
                        ParameterUtils.SetParameterValue(mepCurve, BuiltInParameter.RBS_PIPE_DIAMETER_PARAM, insertElementData.Dimention0);
                        break;
                }
                if (refresh) DocumentRefreshUtils.RegenerateWithRefreshActiveView(this._document);

                // The level is looked up from the elevation of end 0 of the location curve, so a
                // sloped curve takes the level of its start point.
                Curve p = LocationUtils.GetLocationCurveCurve(mepCurve);
                XYZ point0 = CurveUtils.GetEndPoint(p, 0);
                Level levelEnd = LevelUtils.GetLevelByElevation(point0.Z, true, this._document, true);
                // Levels are compared by name, and the level is reassigned only on a mismatch; if
                // no level is found, the exception is logged and the sizes already written stay in
                // place.
                if (levelEnd.Name != mepCurve.ReferenceLevel.Name)
                {
                    mepCurve.ReferenceLevel = levelEnd;
                }
                if (refresh) DocumentRefreshUtils.RegenerateWithRefreshActiveView(this._document);
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" ChangeParameters(ref MEPCurve duct, InsertElementData insertElementData)  ", e); }
        }


        //
        // GetDuctType(...)
        //  

        private DuctType GetDuctType(Shape shape)
        {
            try
            {
                var types = CollectorUtils.GetElementTypesOfClass(this._document, typeof(DuctType));
                DuctType ductType = null;
                foreach (Element type in types)
                {
                    DuctType t = type as DuctType;
                    if (t != null && GetMEPCurveTypeShape(t) == shape)
                    {
                        ductType = t;
                        break;
                    }
                }
                return ductType;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" GetDuctType(Shape shape)  ", e); }
            return null;
        }


        //
        // GetMEPCurveTypeShape(...)
        //

        private Shape GetMEPCurveTypeShape(MEPCurveType type)
        {
            try
            {
                // The lists are checked in a fixed order: rectangular, round, oval, then pipe
                // types. A name that appears in more than one list takes the first match, so a
                // name in both RoundDuct and OvalDuct yields Round. Matching is exact and
                // case-sensitive, and a name in no list yields Undefined.
                Shape result = Shape.Undefined;
                String typeName = ParameterUtils.GetParameterValueString(type, BuiltInParameter.ALL_MODEL_TYPE_NAME);
                foreach (String id in StringUtils.GetParsedStringData(IfcShapeNames.RectangularDuct))
                {
                    if (id == typeName) { result = Shape.Rectangular; return result; }
                }
                foreach (String id in StringUtils.GetParsedStringData(IfcShapeNames.RoundDuct))
                {
                    if (id == typeName) { result = Shape.Round; return result; }
                }
                foreach (String id in StringUtils.GetParsedStringData(IfcShapeNames.OvalDuct))
                {
                    if (id == typeName) { result = Shape.Oval; return result; }
                }
                foreach (String id in StringUtils.GetParsedStringData(IfcShapeNames.PipeTypes))
                {
                    // Names from the pipe type list count as Round; the break leads to the same
                    // return as the earlier loops.
                    if (id == typeName) { result = Shape.Round; break; }
                }
                return result;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" GetMEPCurveTypeShape(MEPCurveType type)  ", e); }
            return Shape.Undefined;
        }


        /// <summary>
        /// The method returns Succeeded when the pick loop is ended by an empty pick or when a
        /// batch completes. It returns Cancelled on a user cancel, a failed insertion, a rollback
        /// with unit problems, or an error.
        /// </summary>
        public Autodesk.Revit.UI.Result InsertMepCurves(BuiltInCategory category, String transactionName)
        {
            try
            {
                Boolean deleteSelectedElements = false;
                // Yes deletes each source element after its curve is created, No keeps it, and
                // Cancel stops before any transaction is started.
                DialogResult dialogResult = MessageBoxUtilities.ShowTextYesNoCancel(ML.ML.GetString(ML.Ifc.messageDeleteElements));
                if (dialogResult == DialogResult.Cancel)
                {
                    return Autodesk.Revit.UI.Result.Cancelled;
                }
                else if (dialogResult == DialogResult.Yes)
                {
                    deleteSelectedElements = true;
                }

                // Only family instances of the given category count; if none are selected, the
                // code switches to the interactive pick loop below.
                List<Element> selecteds = SelectionUtils.GetElementsSelected(this._uiApp, category, typeof(FamilyInstance));
                if (selecteds.Count == 0)
                {
                    // Each pick gets its own transaction, so earlier picks stay committed if a
                    // later one fails. The loop exits only through a return, and an exception
                    // inside one iteration rolls back that pick and prompts again.
                    while (true)
                    {
                        Transaction tr = this.InitTransaction(transactionName);
                        try
                        {
                            IfcFilter filter = new IfcFilter(new BuiltInCategory[] { category }, false);
                            String caption = Tallenex.Mui.Localization.GetString("globalCaptionSelectElement");
                            Element elSelected = SelectionUtils.PromptUserToSelectInModel(this._uiApp.ActiveUIDocument, ObjectType.Element, filter, caption, true);
                            if (elSelected == null)
                            {
                                tr.RollBack();
                                // An empty pick ends the session as a success, keeping all picks
                                // committed earlier.
                                return Autodesk.Revit.UI.Result.Succeeded;
                            }
                            FamilyInstance fi = elSelected as FamilyInstance;
                            // A non-family-instance pick is skipped, and its transaction is
                            // rolled back before the next one starts.
                            if (fi == null)
                            {
                                tr.RollBack();
                                continue;
                            }
                            // A pick that cannot be converted rolls back only its own transaction
                            // but ends the whole session as Cancelled.
                            if (!this.InsertMepCurve(deleteSelectedElements, fi, category))
                            {
                                tr.RollBack();
                                return Autodesk.Revit.UI.Result.Cancelled;
                            }
                            tr.Commit();
                            // Commit can still leave the transaction rolled back when Revit
                            // reports failures; CheckTransaction then shows unit hints and stops
                            // the loop.
                            if (!this.CheckTransaction(ref tr))
                            { return Autodesk.Revit.UI.Result.Cancelled; }
                        }
                        catch
                        {
                            tr.RollBack();
                        }
                    }
                }
                else
                {
                    // In batch mode all elements share one transaction, so the whole batch commits
                    // or rolls back as one.
                    ZenneNia.Extentions.Utilities.ProgressUtilities.Show(Tallenex.Mui.Localization.GetString("globalCaptionProceedingData"));

                    Int32 count = selecteds.Count;
                    Int32 ii = 0;
                    Progress.ProgressInit(count);
                    Progress.ShowCancelButton();

                    Transaction tr = this.InitTransaction(transactionName);
                    try
                    {
                        Int32 outCount = 0;
                        foreach (Element el in selecteds)
                        {
                            // An exception for one element is swallowed, so that element is
                            // skipped but still counted in the progress display.
                            try
                            {
                                ii++;
                                Progress.ProgressNext();
                                Progress.SetComment(ii.ToString() + "  /  " + count.ToString());

                                // Elements that already contain an MEP curve of this category are
                                // skipped and left out of the final count.
                                if (IfcGeometry.ContainsMepCurve(el as FamilyInstance, category)) continue;

                                Boolean result = this.InsertMepCurve(deleteSelectedElements, el, category);
                                // One failed element rolls back the entire batch, including curves
                                // created and sources deleted before it.
                                if (!result)
                                {
                                    tr.RollBack();
                                    return Autodesk.Revit.UI.Result.Cancelled;
                                }
                                else { outCount++; }

                                // Cancellation is checked after each element, and honouring it
                                // discards all work done so far in the batch.
                                if (Progress.WasTerminatedByUser)
                                {
                                    tr.RollBack();
                                    return Autodesk.Revit.UI.Result.Cancelled;
                                }
                            }
                            catch { }
                        }
                        Progress.ProgressMargue();

                        tr.Commit();
                        if (!this.CheckTransaction(ref tr))
                        { return Autodesk.Revit.UI.Result.Cancelled; }

                        // The message reports only successful insertions: for example, 10 selected
                        // elements of which 3 already contain curves give a count of 7.
                        String categoryName = Utilities.Utilities.GetLabelFor(this._document, category);
                        MessageBoxUtilities.ShowMessage1(Tallenex.Mui.Localization.GetString("messageElementsOfCategoryProceeded", new String[] { outCount.ToString(), categoryName }), MessageBoxIcon.Information, true, false);
                        return Autodesk.Revit.UI.Result.Succeeded;

                    }
                    catch
                    {
                        // The rollback is guarded because the transaction may already be committed
                        // or may not exist.
                        try { tr.RollBack(); }
                        catch { }
                    }
                }
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" InsertMepCurves(BuiltInCategory category)  ", e, this); }
            // Reached after a logged exception or a batch-level error, so every error ends as
            // Cancelled.
            return Autodesk.Revit.UI.Result.Cancelled;
        }


        /// <summary>
        /// Starts a transaction that routes failures through IfcInsertElementsFailuresPreprocessor
        /// and clears them after rollback; it returns null if setup or Start throws.
        /// </summary>
        private Transaction InitTransaction(String transactionName)
        {
            try
            {
                Transaction transaction = new Transaction(this._document, transactionName);
                FailureHandlingOptions failOpt = transaction.GetFailureHandlingOptions();
                failOpt.SetFailuresPreprocessor(new IfcInsertElementsFailuresPreprocessor());
                failOpt.SetClearAfterRollback(true);
                transaction.SetFailureHandlingOptions(failOpt);
                transaction.Start();
                return transaction;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" aaaa  ", e); }
            return null;
        }


        /// <summary>
        /// Returns true unless the transaction ended RolledBack. In that case it checks the
        /// pipe-size and duct-size display units against the document's unit system, shows any
        /// mismatches, and returns false. The ref parameter is never reassigned.
        /// </summary>
        private Boolean CheckTransaction(ref Transaction tr)
        {
            try
            {
                if (tr.GetStatus() == TransactionStatus.RolledBack)
                {
                    Units units = this._document.GetUnits();
                    FormatOptions lengthOptions = null;
                    FormatOptions massOptions = null;
                    try
                    {
                        //  On some systems "FormatOptions" can not be readed!
                        lengthOptions = units.GetFormatOptions(UnitType.UT_PipeSize);
                        massOptions = units.GetFormatOptions(UnitType.UT_HVAC_DuctSize);
                    }
                    catch { }

                    // If either format option cannot be read, the check fails with a single
                    // generic message instead of per-unit hints.
                    if (lengthOptions == null || massOptions == null)
                    {
                        MessageBoxUtilities.ShowMessage1(ML.ML.GetString(ML.Ifc.messageWrongSize), MessageBoxIcon.Error, true, false);
                        return false;
                    }

                    String errorText = String.Empty;
                    DisplayUnit system = this._document.DisplayUnitSystem;
                    // Only METRIC and IMPERIAL are checked; any other system adds no text, so a
                    // rolled-back transaction then returns true.
                    switch (system)
                    {
                        case DisplayUnit.METRIC:
                            // A metric document needs millimetres for both pipe and duct sizes;
                            // each mismatch appends its own message.
                            if (lengthOptions.DisplayUnits != DisplayUnitType.DUT_MILLIMETERS) errorText += ML.ML.GetString(ML.Ifc.message005);
                            if (massOptions.DisplayUnits != DisplayUnitType.DUT_MILLIMETERS) errorText += ML.ML.GetString(ML.Ifc.message006);
                            break;

                        case DisplayUnit.IMPERIAL:
                            if (lengthOptions.DisplayUnits != DisplayUnitType.DUT_FRACTIONAL_INCHES && lengthOptions.DisplayUnits != DisplayUnitType.DUT_DECIMAL_INCHES)
                                errorText += ML.ML.GetString(ML.Ifc.message007);
                            // In an imperial document, duct sizes pass in millimetres or decimal
                            // inches, while pipe sizes need fractional or decimal inches.
                            if (massOptions.DisplayUnits != DisplayUnitType.DUT_MILLIMETERS && massOptions.DisplayUnits != DisplayUnitType.DUT_DECIMAL_INCHES)
                                errorText += ML.ML.GetString(ML.Ifc.message008);
                            break;
                    }

                    if (!String.IsNullOrEmpty(errorText))
                    {
                        // The heading message is put before the collected item messages, so all
                        // problems appear in one box.
                        errorText = ML.ML.GetString(ML.Ifc.message009) + errorText;
                        MessageBoxUtilities.ShowMessage1(errorText, MessageBoxIcon.Error, true, false);
                        return false;
                    }
                }

                return true;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" aaaa  ", e); }
            return false;
        }


        /// <summary>
        /// Converts one element: its insert data must exist and have location points, or the result
        /// is false and the caller cancels. The source element is deleted only after a successful
        /// insertion.
        /// </summary>
        private Boolean InsertMepCurve(Boolean deleteSelectedElements, Element el, BuiltInCategory category)
        {
            try
            {
                Boolean result = false;
                InsertElementData insertElementData = IfcGeometry.GetInsertElementData(el, category, true);
                if (insertElementData != null && insertElementData.LocationPoints != null)
                {
                    result = this.InsertMepCurve(insertElementData);
                    // The deletion runs inside the caller's transaction, so any later rollback
                    // restores the source element too.
                    if (result && deleteSelectedElements) DocumentUtils.DeleteElement(el);
                }
                return result;
            }
            catch (Exception e)
            { DebugUtils.WriteLine(" InsertMepCurve(bool deleteSelectedElements, Element el, BuiltInCategory category)  ", e); }
            return false;
        }

        /// <summary>
        /// Opens the rule-parameter form on the stored set, or on a default set built from the
        /// document when none is stored, and keeps the edited set only on OK. It returns Cancelled
        /// whatever the dialog result.
        /// </summary>
        public Autodesk.Revit.UI.Result Configure(String transactionName)
        {
            RuleParameterSet ruleParameterSet = ConstantsIfc.ParameterSet;
            if (ruleParameterSet == null) ruleParameterSet = ConstantsIfc.InitDefault(this._document);
            FormRuleParameters form = new FormRuleParameters(ruleParameterSet, transactionName, false, this._document);
            form.ShowDialog();
            if (form.DialogResult == DialogResult.OK)
            {
                ConstantsIfc.ParameterSet = form.ParameterSet;
            }
            return Autodesk.Revit.UI.Result.Cancelled;
        }


    }
}
