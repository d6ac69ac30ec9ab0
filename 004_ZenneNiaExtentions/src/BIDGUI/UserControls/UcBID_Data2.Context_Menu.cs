/*
 * Context-menu commands of the bid data grid that write computed values into Revit elements. They
 * assign MEP spaces to an existing or new zone, write elevations or coordinates into a chosen
 * parameter, and set structural framing location marks. Each Click handler hands its _ClickTask to
 * TaskExecutor.ExecuteTaskModalOrModless with ModelessDomainName, and the task does the work. The
 * tasks follow one pattern: switch ExecuteUpdater off, read the category, parameter name and
 * selected elements from dataGridView, and call StartTransaction. They then change the elements,
 * call EndTransaction(false) and refresh only the affected elements, and finally call
 * EndTransaction(true) and switch ExecuteUpdater back on.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.Exceptions;
using Tallenex.Mui;
using TelveTor.Utils;
using ZenneNia.Extentions.BIDGUI.Utils;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Forms;
using ZenneNia.Extentions;
using ZenneNia.Extentions.Common;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.SortMark;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using TelveTor.Geometry;
using TaskExecutor = ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls.TaskExecutor;
using CalculateCoordinatesCommand = ZenneNia.Extentions.Common.Controls.Modify2MenuCommands.CalculateCoordinates;


namespace ZenneNia.Extentions.BIDGUI.UserControls
{
    public partial class UcBidData : UserControl
    {
        #region Context Menu

        #region Zone
        /// <summary>
        /// Moves the spaces selected in the grid to a zone the user picks from a list, or to a new
        /// zone they name, then refreshes the zone columns for the moved spaces. Exceptions
        /// anywhere are swallowed, and the finally block still calls EndTransaction(true) and
        /// restores ExecuteUpdater.
        /// </summary>
        public void menuItemSetZone_ClickTask(object sender, EventArgs e)
        {
            // Switched off for the whole operation and switched back on in the finally block, so
            // it is restored on every path, including cancelled dialogs.
            ExecuteUpdater = false;
            try
            {
                // Only rows whose elements are in the MEP Spaces category are taken; if none
                // convert to spaces, nothing past this point runs except the finally block.
                List<Element> selectedElements = ZenneNia.Extentions.BIDGUI.Utils.BidDataUtils.GetSelectedElementsOfCategory(dataGridView, (int)BuiltInCategory.OST_MEPSpaces);
                List<Space> selectedSpaces = selectedElements.ConvertToSpaces();

                if (selectedSpaces != null && selectedSpaces.Count > 0)
                {
                    List<Zone> zones = DocumentHolder.CurrentProjectDocument.GetZones();
                    // Each zone is offered under its Name with the Zone object itself as the
                    // value, so the chosen item comes back through SelectedId as a Zone.
                    IEnumerable<KeyValuePair<string, object>> pairs = zones.Select(z => new KeyValuePair<string, object>(z.Name, z));
                    var list = pairs.ToList();
                    // A last entry with a null value stands for creating a new zone; its caption
                    // is the localized new-zone text wrapped in angle brackets. The null value is
                    // what the branch below tests to tell this entry apart from a real zone.
                    list.Add(new KeyValuePair<string, object>("<" + Localization.GetString("globalCaptionNewZone") + ">", null));

                    FormListSelector form = new FormListSelector(list);
                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        // The transaction starts only after the user confirms the list, so
                        // cancelling the first dialog changes nothing in the document.
                        StartTransaction(Localization.GetString("menuItemSetZone"));

                        // Passed by ref because both ChangeSpaceZone overloads replace it with
                        // their own list; it stays empty when the user cancels the name prompt or
                        // enters an empty name.
                        List<Element> processedElements = new List<Element>();

                        bool changingAllEdited = true;
                        if (form.SelectedId != null)
                        {
                            // A non-null SelectedId that is not a Zone falls through with no
                            // change, which leaves processedElements empty and skips the refresh.
                            var selectedZone = form.SelectedId as Zone;
                            if (selectedZone != null)
                            {
                                // False here means there was nothing to move or the spaces could
                                // not be added to the chosen zone.
                                changingAllEdited = ChangeSpaceZone(selectedSpaces, selectedZone, zones, ref processedElements);
                                if (!changingAllEdited)
                                {
                                    System.Windows.Forms.MessageBox.Show(Localization.GetString("messageUnexpectedErrorTryAgain"),
                                        ZenneNia.Extentions.Common.ConfigAppDomain.GetComponentDisplayName(),
                                        MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                }
                            }
                        }
                        else
                        {
                            // A null selection means the new-zone entry was picked, so the name is
                            // asked for in a second dialog typed as string.
                            FormGetValue formGetValue = new FormGetValue(Localization.GetString("messageEnterNewZoneName"), typeof(string));
                            if (formGetValue.ShowDialog() == DialogResult.OK)
                            {
                                string newZoneName = (string)formGetValue.ReturnValue;
                                if (!string.IsNullOrEmpty(newZoneName))
                                {
                                    ChangeSpaceZone(selectedSpaces, newZoneName, zones, ref processedElements);
                                }
                            }
                        }

                        // Nothing is written back to the grid unless at least one space was
                        // processed.
                        if (processedElements != null && processedElements.Count > 0)
                        {
                            this.EndTransaction(false);
                            // The column name defaults to the grid's own zone column name and is
                            // replaced by Revit's label for the space zone-name parameter when
                            // that label is not blank; any exception from the label lookup keeps
                            // the default.
                            string parameterName = GlobalConstantsBid.ColumnName_Zone;
                            string parameterLabelName;
                            try
                            {
                                parameterLabelName = LabelUtils.GetLabelFor(BuiltInParameter.SPACE_ASSOC_ZONE_NAME);
                                if (!string.IsNullOrWhiteSpace(parameterLabelName))
                                {
                                    parameterName = parameterLabelName;
                                }
                            }
                            catch { }
                            // Both the label-based column and the zone-name ParameterInfo are
                            // ensured in the parameter lists. The refresh receives true if either
                            // call returned true and updates both the global zone-name column and
                            // the label-based column, for the moved spaces only.
                            bool parameterExistsOnRefresh = AddToSelectedAndAllParametersIfNotExist(parameterName, processedElements);
                            bool parameterExistsOnRefresh2 = AddToSelectedAndAllParametersIfNotExist(ParameterInfo.GetZoneNameParameterInfo());
                            this.RefreshDataLIGHT(processedElements,
                                new List<string>() { TelveTor.Global.GlobalConstants.ParameterName_Zone_Name, parameterName },
                                parameterExistsOnRefresh || parameterExistsOnRefresh2);
                        }
                    }
                }
            }
            catch { }
            finally
            {
                // Runs on every path once the try is entered, including when the user cancelled,
                // no spaces were selected, or an exception was caught above.
                EndTransaction(true);
                ExecuteUpdater = true;
            }
        }
        /// <summary>
        /// Moves every non-null space to the given zone and deletes zones left empty. Each space is
        /// first removed from its current zone one at a time, then all are added to the target in
        /// one AddSpaces call. Returns false when there are no spaces or AddSpaces throws, true
        /// otherwise. For example, spaces A and B in Z1 and C in Z2 moved to Z3 leave Z1 and Z2
        /// empty, so both are deleted unless one of them is the default zone.
        /// </summary>
        private bool ChangeSpaceZone(List<Space> selectedSpaces, Zone zone, List<Zone> zones, ref List<Element> processedElements)
        {
            if (selectedSpaces != null && selectedSpaces.Count > 0)
            {
                // Replaces the caller's list, which is why the parameter is ref; each space is
                // added here before its removal from the old zone is tried, so a space whose
                // removal fails is still added to the target and reported.
                processedElements = new List<Element>();
                // Each old zone is recorded once, compared with ElementComparer, so a zone that
                // held several of the selected spaces is checked for deletion only once.
                List<Zone> oldZones = new List<Zone>();
                SpaceSet spaceSet = new SpaceSet();
                foreach (Space space in selectedSpaces)
                {
                    try
                    {
                        if (space != null)
                        {
                            var id = space.Id;

                            spaceSet.Insert(space);
                            processedElements.Add(space);

                            // A set holding just this space keeps each removal separate; an
                            // exception for one space, such as one with no zone, is swallowed and
                            // does not stop the others.
                            SpaceSet removeSpaceSet = new SpaceSet();
                            removeSpaceSet.Insert(space);
                            try
                            {
                                if (!oldZones.Contains(space.Zone, ElementComparer<Zone>.Instance))
                                {
                                    oldZones.Add(space.Zone);
                                }
                                space.Zone.RemoveSpaces(removeSpaceSet);
                            }
                            catch { }
                        }
                    }
                    catch { }
                }

                // The set can be empty here only when every entry in the list was null.
                if (spaceSet != null && spaceSet.Size > 0)
                {
                    try
                    {
                        zone.AddSpaces(spaceSet);
                    }
                    catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
                    {
                        // The error goes to the debug output and the method returns before the
                        // old-zone cleanup below runs.
                        DebugUtils.WriteLine(ex);
                        return false;
                    }
                }
                else
                {
                    return false;
                }

                //Remove unused zones
                foreach (Zone oldZone in oldZones.Select(z => z.Document.GetElement(z.Id) as Zone))
                {
                    // The old zones are re-read from their document by id in the loop header, so
                    // this count reflects the removals and the add; when the target was also one
                    // of the old zones it still holds spaces and is kept. Default zones are never
                    // deleted.
                    if (oldZone != null && oldZone.Spaces.Size == 0
                        && !oldZone.IsDefaultZone)
                    {
                        // Single requires exactly one zone with this id in the cached list,
                        // otherwise it throws; removing the entry keeps the caller's list from
                        // holding a deleted zone.
                        Zone cachedOldZone = zones.Where(z => z.Id == oldZone.Id).Single();
                        zones.Remove(cachedOldZone);

                        DocumentHolder.CurrentProjectDocument.DeleteElement(oldZone);
                    }
                }
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Creates a zone named newZoneName on the level and phase of the first non-null selected
        /// space, then moves all the selected spaces into it through the other overload. Nothing is
        /// created when the list is empty or holds only nulls.
        /// </summary>
        private void ChangeSpaceZone(List<Space> selectedSpaces, string newZoneName, List<Zone> zones, ref List<Element> processedElements)
        {
            if (selectedSpaces != null && selectedSpaces.Count > 0)
            {
                ElementId newZoneLevelId = null;
                Space firstSpace = null;
                foreach (Space space in selectedSpaces)
                {
                    try
                    {
                        if (space != null)
                        {
                            newZoneLevelId = space.Id;
                            firstSpace = space;
                            break;
                        }
                    }
                    catch { }
                }
                if (firstSpace != null)
                {
                    // The phase comes from the space's ROOM_PHASE_ID parameter, read as an element
                    // id and looked up as a Phase, so the new zone shares the first space's phase.
                    newZoneLevelId = firstSpace.GetParameter(BuiltInParameter.ROOM_PHASE_ID).AsElementId();
                    Autodesk.Revit.DB.Phase SpacePhase = CollectorUtils.GetElement(DocumentHolder.CurrentProjectDocument, newZoneLevelId) as Autodesk.Revit.DB.Phase;

                    Zone newZone = DocumentHolder.CurrentProjectDocument.Create.NewZone(firstSpace.Level, SpacePhase);
                    newZone.Name = newZoneName;

                    // The new zone joins the cached list only when no zone there already has this
                    // name.
                    if (!zones.Any(x => x.Name == newZoneName))
                    {
                        zones.Add(newZone);
                    }

                    // A false result is reported with a message box only; the zone created above
                    // is not touched here.
                    var result = ChangeSpaceZone(selectedSpaces, newZone, zones, ref processedElements);
                    if (!result)
                    {
                        System.Windows.Forms.MessageBox.Show("Unexpected Error Ocuured. Pleas try again.");
                    }
                }
            }
        }
        #endregion

        #region Calculate Elevations
        /// <summary>
        /// Each Calculate Elevations Click handler only queues its _ClickTask through TaskExecutor
        /// with ModelessDomainName. Each _ClickTask passes a fixed code to RecalculateElevations:
        /// ProjectTop "PT", ProjectBottom "PB", LevelTop "LT", LevelBottom "LB", SharedTop "T",
        /// SharedBottom "B".
        /// </summary>
        public void menuItemCalculateElevationsProjectTop_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsProjectTop_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsProjectTop_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("PT");
        }
        public void menuItemCalculateElevationsProjectBottom_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsProjectBottom_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsProjectBottom_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("PB");
        }
        public void menuItemCalculateElevationsLevelTop_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsLevelTop_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsLevelTop_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("LT");
        }
        public void menuItemCalculateElevationsLevelBottom_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsLevelBottom_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsLevelBottom_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("LB");
        }
        /// <summary>
        /// The shared variants use the one-letter codes "T" and "B", unlike the two-letter project
        /// and level codes.
        /// </summary>
        public void menuItemCalculateElevationsSharedTop_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsSharedTop_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsSharedTop_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("T");
        }
        public void menuItemCalculateElevationsSharedBottom_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateElevationsSharedBottom_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateElevationsSharedBottom_ClickTask(object sender, System.EventArgs e)
        {
            this.RecalculateElevations("B");
        }
        /// <summary>
        /// Writes an elevation for each target element into a length parameter through
        /// CalculateElevations.CalculateElevationss, using the given code. Virtual, so a derived
        /// control can replace it.
        /// </summary>
        public virtual void RecalculateElevations(string code)
        {
            this.ExecuteUpdater = false;

            string parameterNameMark = null;
            List<Element> selectedEleemnts = null;
            DataGridView DataGridView = this.dataGridView;

            bool doUpdateCopyParameterFromComboBoxText = false;
            Category selectedCategory = null;

            // Fills the flag, category, parameter name and selected elements from dataGridView,
            // limited to Length parameters; when it returns false nothing is changed and only
            // ExecuteUpdater is restored.
            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out doUpdateCopyParameterFromComboBoxText, ref selectedCategory, ref parameterNameMark, ref selectedEleemnts, ref DataGridView, this.DocumentHolder.CurrentProjectDocument, ParameterType.Length, true))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemCalculateElevations"));

                    // When the flag is set, the parameter name is replaced by the one
                    // InstaceTextParametersGetter returns for the selected category and the Length
                    // type.
                    if (doUpdateCopyParameterFromComboBoxText)
                    {
                        parameterNameMark = InstaceTextParametersGetter.GetParameter(this.DocumentHolder.CurrentProjectDocument, selectedCategory, "", Autodesk.Revit.DB.ParameterType.Length, "");
                    }
                    // A blank name ends the try without changes, and the finally block still calls
                    // EndTransaction(true).
                    if (!string.IsNullOrWhiteSpace(parameterNameMark))
                    {
                        // Both an empty selection and a single selected element widen the target
                        // to every element of the selected category held by BidDataHolder; for
                        // example, one selected row out of 40 in the category means all 40 get new
                        // elevations. Two or more selected elements are used as they are.
                        if (selectedEleemnts.Count == 0)
                        {
                            selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }
                        if (selectedEleemnts.Count == 1)
                        {
                            selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }
                        if (selectedEleemnts.Count > 0)
                        {
                            CalculateElevations.CalculateElevationss(code, selectedEleemnts, parameterNameMark, DocumentHolder.UiApp, true);

                            // Reached only when CalculateElevationss returns without throwing;
                            // every target element is then passed to the refresh, not only those
                            // whose value changed.
                            this.EndTransaction(false);

                            bool parameterExistsOnRefresh = AddToSelectedAndAllParametersIfNotExist(parameterNameMark, selectedEleemnts);

                            this.RefreshDataLIGHT(selectedEleemnts, new List<string>() { parameterNameMark }, parameterExistsOnRefresh);
                        }
                    }
                }
                catch { }
                finally
                {
                    EndTransaction(true);
                }
            }

            // Placed after the if rather than in a finally, so it also runs when the grid data
            // check returns false.
            this.ExecuteUpdater = true;
        }
        #endregion

        #region Calculate Coordinates

        #region Shared
        /// <summary>
        /// Same queuing pattern as the elevation handlers; each coordinates _ClickTask passes one
        /// CurveCalculationtype to CalculateCoordinates, Shared or Project combined with the start,
        /// middle or end point.
        /// </summary>
        public void menuItemCalculateCoordinatesSharedByStartPoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesSharedByStartPoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesSharedByStartPoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.SharedStartPoint);
        }
        public void menuItemCalculateCoordinatesSharedByMiddlePoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesSharedByMiddlePoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesSharedByMiddlePoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.SharedMiddlePoint);
        }
        public void menuItemCalculateCoordinatesSharedByEndPoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesSharedByEndPoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesSharedByEndPoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.SharedEndPoint);
        }
        #endregion

        #region Project
        public void menuItemCalculateCoordinatesProjectByStartPoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesProjectByStartPoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesProjectByStartPoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.ProjectStartPoint);
        }
        public void menuItemCalculateCoordinatesProjectByMiddlePoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesProjectByMiddlePoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesProjectByMiddlePoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.ProjectMiddlePoint);
        }

        public void menuItemCalculateCoordinatesProjectByEndPoint_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemCalculateCoordinatesProjectByEndPoint_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemCalculateCoordinatesProjectByEndPoint_ClickTask(object sender, System.EventArgs e)
        {
            this.CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype.ProjectEndPoint);
        }
        #endregion

        /// <summary>
        /// Writes a coordinates string into a text parameter of each target element for the given
        /// point type. Target selection, including the widening of an empty or single selection to
        /// the whole category, works as in RecalculateElevations, but the grid data check asks for
        /// String storage parameters.
        /// </summary>
        public void CalculateCoordinates(CalculateCoordinatesCommand.CurveCalculationtype pointType)
        {
            this.ExecuteUpdater = false;

            string parameterNameMark = null;
            List<Element> selectedEleemnts = null;
            DataGridView DataGridView = this.dataGridView;

            bool doUpdateCopyParameterFromComboBoxText = false;
            Category selectedCategory = null;

            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out doUpdateCopyParameterFromComboBoxText, ref selectedCategory, ref parameterNameMark, ref selectedEleemnts, ref DataGridView, this.DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemCalculateCoordinates"));
                    if (doUpdateCopyParameterFromComboBoxText)
                    {
                        parameterNameMark = InstaceTextParametersGetter.GetParameter(this.DocumentHolder.CurrentProjectDocument, selectedCategory, "", Autodesk.Revit.DB.ParameterType.Text, "");
                    }

                    if (!string.IsNullOrWhiteSpace(parameterNameMark))
                    {
                        if (selectedEleemnts.Count == 0)
                        {
                            selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }
                        if (selectedEleemnts.Count == 1)
                        {
                            selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                        }

                        if (selectedEleemnts.Count > 0)
                        {
                            CalculateCoordinatesCommand ReviseBuildingModelForBudgeting = new CalculateCoordinatesCommand(DocumentHolder.UiApp, true);
                            List<Element> processedElements = new List<Element>();

                            // Elements without the named parameter, or whose parameter is not of
                            // Text type, are skipped; only elements where Set returns true count
                            // as processed, so the refresh covers just the changed ones.
                            foreach (Element element in selectedEleemnts)
                            {
                                Parameter coordinatesParam = element.GetParameter(parameterNameMark);
                                if ((coordinatesParam != null) && (coordinatesParam.Definition.ParameterType == ParameterType.Text))
                                {
                                    var newCoordinates = ReviseBuildingModelForBudgeting.CalculateCoordinatess(element, pointType);
                                    var changed = coordinatesParam.Set(newCoordinates);
                                    if (changed)
                                    {
                                        processedElements.Add(element);
                                    }
                                }
                            }

                            //Create missed shared parameters from current tools
                            Dictionary<string, ZenneNia.Extentions.Utilities.SharedParameters.Definition> mergeSharedDefinitions
                            = new Dictionary<string, ZenneNia.Extentions.Utilities.SharedParameters.Definition>();

                            // Runs inside the transaction after the values are written, whether or
                            // not any element changed, with an empty definitions dictionary and
                            // the shared file from
                            // InstaceTextParametersGetter.tools4RevitSharedFile.
                            ZenneNia.Extentions.Utilities.SharedParameters.CreateSharedParametersNew(DocumentHolder.CurrentProjectDocument,
                                InstaceTextParametersGetter.tools4RevitSharedFile, "", mergeSharedDefinitions, false, true, false, false, false, false);

                            // With no changed element, EndTransaction(false) and the refresh are
                            // skipped, and only EndTransaction(true) in the finally block runs.
                            if (processedElements != null && processedElements.Count > 0)
                            {
                                this.EndTransaction(false);
                                bool parameterExistsOnRefresh = AddToSelectedAndAllParametersIfNotExist(parameterNameMark, processedElements);

                                this.RefreshDataLIGHT(processedElements, new List<string>() { parameterNameMark }, parameterExistsOnRefresh);
                            }
                        }
                    }
                }
                catch { }
                finally
                {
                    EndTransaction(true);
                }
            }

            this.ExecuteUpdater = true;
        }
        #endregion

        #region Structural Framing Grids
        #region Start
        /// <summary>
        /// Each framing Click handler queues its _ClickTask, which passes the start, middle or end
        /// LocationMarkType to SetFramingLocationMarkClick.
        /// </summary>
        public void menuItemSetFramingLocationMarkStart_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemSetFramingLocationMarkStart_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemSetFramingLocationMarkStart_ClickTask(object sender, System.EventArgs e)
        {
            this.SetFramingLocationMarkClick(StructuralFramingGrids.LocationMarkType.StartLocationMark);
        }
        #endregion

        #region Location
        public void menuItemSetFramingLocationMark_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemSetFramingLocationMark_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemSetFramingLocationMark_ClickTask(object sender, System.EventArgs e)
        {
            this.SetFramingLocationMarkClick(StructuralFramingGrids.LocationMarkType.LocationMark);
        }
        #endregion

        #region End
        public void menuItemSetFramingLocationMarkEnd_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemSetFramingLocationMarkEnd_ClickTask(sender, e), ModelessDomainName);
        }
        public void menuItemSetFramingLocationMarkEnd_ClickTask(object sender, System.EventArgs e)
        {
            this.SetFramingLocationMarkClick(StructuralFramingGrids.LocationMarkType.EndLocationMark);
        }
        #endregion

        /// <summary>
        /// Writes location marks into a text parameter of the target elements through
        /// StructuralFramingGrids.SetLocationMarks, and refreshes only the elements that call
        /// returns.
        /// </summary>
        public void SetFramingLocationMarkClick(StructuralFramingGrids.LocationMarkType locationMarkType)
        {
            this.ExecuteUpdater = false;

            string parameterNameMark = null;
            List<Element> selectedEleemnts = null;
            DataGridView DataGridView = this.dataGridView;

            bool doUpdateCopyParameterFromComboBoxText = false;
            Category selectedCategory = null;

            if (CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED(out doUpdateCopyParameterFromComboBoxText, ref selectedCategory, ref parameterNameMark, ref selectedEleemnts, ref DataGridView, this.DocumentHolder.CurrentProjectDocument, StorageType.String))
            {
                try
                {
                    StartTransaction(Localization.GetString("menuItemSetFramingLocationMark"));
                    if (doUpdateCopyParameterFromComboBoxText)
                    {
                        parameterNameMark = InstaceTextParametersGetter.GetParameter(this.DocumentHolder.CurrentProjectDocument, selectedCategory, "", Autodesk.Revit.DB.ParameterType.Text, "");
                    }
                    // The return skips the last line of the method, so ExecuteUpdater is restored
                    // here; the finally block still calls EndTransaction(true).
                    if (string.IsNullOrWhiteSpace(parameterNameMark))
                    {
                        this.ExecuteUpdater = true;
                        return;
                    }

                    // Same widening as the other commands: no selection or a single selected
                    // element means every element of the selected category.
                    if (selectedEleemnts.Count == 0)
                    {
                        selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                    }
                    if (selectedEleemnts.Count == 1)
                    {
                        selectedEleemnts = this.BidDataHolder.GetAllElementsAsElementsForCategory(selectedCategory.Id.IntegerValue);
                    }

                    // Unlike the elevation and coordinates commands, this one also checks the list
                    // for null before using it.
                    if (selectedEleemnts != null && selectedEleemnts.Count > 0)
                    {
                        StructuralFramingGrids ReviseBuildingModelForBudgeting = new StructuralFramingGrids(DocumentHolder.UiApp);

                        List<Element> processedElements = ReviseBuildingModelForBudgeting.SetLocationMarks(
                            selectedEleemnts, parameterNameMark, locationMarkType, true);

                        if (processedElements != null && processedElements.Count > 0)
                        {
                            this.EndTransaction(false);
                            bool parameterExistsOnRefresh = AddToSelectedAndAllParametersIfNotExist(parameterNameMark, processedElements);

                            this.RefreshDataLIGHT(processedElements, new List<string>() { parameterNameMark }, parameterExistsOnRefresh);
                        }
                    }
                }
                catch { }
                finally
                {
                    EndTransaction(true);
                }
            }

            this.ExecuteUpdater = true;
        }
        #endregion

        #region Curtain Grids
        /// <summary>
        /// This only queues menuItemReplaceCurtainWall_Click_Task through TaskExecutor, like the
        /// other Click handlers.
        /// </summary>
        public void menuItemReplaceCurtainWall_Click(object sender, System.EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless(() => this.menuItemReplaceCurtainWall_Click_Task(sender, e), ModelessDomainName);
        }
        #endregion

        #endregion
    }
}
