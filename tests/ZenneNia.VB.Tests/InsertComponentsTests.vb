Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RevitStandIn
Imports Tallenex.Mui
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
Imports ZenneNia.Extentions.InsertElements.InsertElements
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB

''' <summary>
''' Components inserted by rules from the insert tab that the "Insert components" command opens
''' on insert-rules.xml (windows W1 1002 and W2 1004 selected, so the table lists the windows).
''' </summary>
Public Class InsertComponentsTests
    Inherits TempSettingsFolderTests

    ''' <summary>
    ''' Holds the text of every message box that Run's timer closes; xUnit creates a new class
    ''' instance for each test, so the list starts empty in each one.
    ''' </summary>
    Private ReadOnly _messages As New List(Of String)

    ''' <summary>The per-user rules file with one rule for the desk (a point-based family).</summary>
    Private Shared Sub SaveRules(ByVal relatedCategory As BuiltInCategory, ByVal rule As ElementInserRulesType, Optional ByVal item As RulesConfigurationItem = Nothing, Optional ByVal hostType As HostType = HostType.PointBased)
        ' The configuration holds exactly one item, so the command sees only the rule being
        ' tested.
        Dim configuration As New ZenneNia.Extentions.VB.RulesConfiguration With {.Items = New List(Of RulesConfigurationItem)}
        ' A caller's item keeps its own layout, offset and elevation, but the fields set below
        ' always overwrite its id, category, host type and rule.
        item = If(item, New RulesConfigurationItem With {.RuleName = "Desk at windows"})
        ' Each save gets a fresh RuleUID, so a second save in the same test writes a new rule.
        item.RuleUID = Guid.NewGuid()
        item.RelatedCategory = relatedCategory
        item.InsertFamilyType = hostType
        item.Rule = rule
        configuration.Items.Add(item)
        ' The rules are written under this name through ApplicationData; the rules-form tests read
        ' them back from the same file.
        ApplicationData.SerializeXml(configuration, "_RulesConfiguration.xml")
    End Sub

    ''' <summary>
    ''' Runs the command; act gets the insert table once it shows, while message boxes are
    ''' recorded and closed. Every form still open afterwards is closed, so no failure leaves one.
    ''' </summary>
    Private Function Run(ByVal act As Action(Of FormElementsBidInsert), Optional ByVal selected As Integer() = Nothing, Optional ByVal model As String = "insert-rules.xml") As Document
        ' By default the windows 1002 and 1004 are selected; tests pass walls, rooms or pipes
        ' instead.
        Dim application As UIApplication = TestModel.Open(model, If(selected, {1002, 1004}))
        ' Makes act run only for the first visible table.
        Dim started As Boolean = False
        ' A Windows Forms timer ticks on the UI thread, and modal dialogs keep pumping messages,
        ' so it can reach forms the command shows while Run is blocked.
        Dim boxes As New Timer With {.Interval = 100}
        AddHandler boxes.Tick,
            Sub()
                ' OpenForms is copied with ToList, because closing a box changes the collection
                ' while it is being enumerated.
                For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                    ' The message text is read from the box's non-public msgbox_text field by
                    ' reflection.
                    _messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    ' A Yes/No/Cancel question (the rules form's "Save Changes ?") is answered No.
                    Dim no = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No")
                    ' If a box has a No button, No is clicked; otherwise the box is just closed.
                    If no IsNot Nothing Then no.PerformClick() Else box.Close()
                Next
            End Sub
        boxes.Start()
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim form = System.Windows.Forms.Application.OpenForms.OfType(Of FormElementsBidInsert)().FirstOrDefault(Function(f) f.Visible)
                ' Once act has run, later ticks return early, so a table that shows again is left
                ' for the final cleanup.
                If form Is Nothing OrElse started Then Return
                started = True
                Try
                    act(form)
                Finally
                    ' The table is closed even when act throws (for example a failed Assert), so
                    ' the blocked Run call can return and the failure is reported.
                    If form.Visible Then form.Close()
                End Try
            End Sub
        timer.Start()
        Try
            ' This call blocks until the command returns, and both timers do their work meanwhile.
            TestModel.Run(New Start.InsertComponentsCommand(), application)
        Finally
            ' The timers are stopped before any form left open is closed, so no tick acts on a
            ' form that is closing.
            timer.Stop()
            boxes.Stop()
            For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                form.Close()
            Next
        End Try
        ' This fails the test if the insert table never showed.
        Assert.True(started)
        ' The active document is returned so the caller can check what the command placed or
        ' changed.
        Return application.ActiveUIDocument.Document
    End Function

    ''' <summary>Selects the first family type of the category in the components tree and moves it to the selected components.</summary>
    Private Shared Sub AddFirstTypeOf(ByVal control As InsertElementsControl, ByVal categoryName As String)
        ' Single throws unless the tree has exactly one category node with this text.
        Dim category = control.tvComponents.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = categoryName)
        ' BeforeExpand is called directly because the child nodes are read right after it and no
        ' user expands the tree here; the same holds one level down.
        control.InsertElementsControler.BeforeExpand(category)
        Dim family = category.Nodes(0)
        control.InsertElementsControler.BeforeExpand(family)
        ' The first type under the first family becomes the current component, which
        ' buttonAddPlus1 then adds to the selected components.
        control.InsertElementsControler.AfterSelect(family.Nodes(0))
        control.buttonAddPlus1.PerformClick()
    End Sub

    ''' <summary>The configured rule that the first selected component's row holds.</summary>
    Private Shared Function RuleOf(ByVal control As InsertElementsControl) As RulesConfigurationItem
        ' The first selected row's Id cell is converted with CInt and used to look up its
        ' configured rule.
        Return control.InsertElementsControler.GetRulesConfigurationItem(CInt(control.dataGridViewSelectedComponents.Rows(0).Cells("Id").Value))
    End Function

    Private Shared Function Desks(ByVal document As Document) As List(Of FamilyInstance)
        ' Only instances of type 622 other than 1201 are counted, so the result holds just the
        ' desks the command placed.
        Return New FilteredElementCollector(document).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().Where(Function(i) i.Symbol.Id.IntegerValue = 622 AndAlso i.Id.IntegerValue <> 1201).ToList()
    End Function

    <Fact>
    Public Sub TheCommandPlacesTheDeskAtBothWindowsByItsRuleAndKeepsItOnOK()
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.LocationPoint)

        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                               ' The chosen desk row carries the saved rule, found by its name.
                               Assert.Equal("Desk at windows", RuleOf(form.ControlInsertElements).RuleName)
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               ' The count is 2, one desk for each selected window.
                               Assert.Equal("2", form.ControlInsertElements.labelInsertedElements.Text)
                               form.buttonOK.PerformClick()
                           End Sub)

        ' Each desk stands at its window's point and takes the window's Zone (a model property).
        Dim placed = Desks(document).ToDictionary(Function(d) d.Parameter("Zone").AsString(), Function(d) CType(d.Location, LocationPoint).Point)
        ' ToDictionary throws if two desks share a Zone, so two entries show that each window gave
        ' its own desk.
        Assert.Equal(2, placed.Count)
        Assert.True(placed("West").IsAlmostEqualTo(New XYZ(0, 10, 2.9527559055118111)))
        Assert.True(placed("East").IsAlmostEqualTo(New XYZ(30, 5, 2.9527559055118111)))
    End Sub

    <Fact>
    Public Sub TheLineRuleSpacesTheDesksAlongTheWallAtTheRulesSideOffsetWithoutItsEnds()
        ' Five points along the west wall (0,0)-(0,20): with no start/end option the two at its ends
        ' are dropped; each desk stands off the wall's line by the side offset, at the rule's
        ' elevation (its "Elevation from Level", a level-based family), and is hosted by it.
        SaveRules(BuiltInCategory.OST_Walls, ElementInserRulesType.ElementsOnLine,
                  New RulesConfigurationItem With {.RuleName = "Desks along the wall", .LayoutRule = LayoutRule.FixedNumber, .LayoutRuleValue = 5, .Offset = 0.5, .Elevation = 1.5})

        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               form.buttonOK.PerformClick()
                           End Sub, {701})

        Dim placed = Desks(document)
        Assert.All(placed, Sub(d) Assert.Equal(701, d.Host.Id.IntegerValue))
        ' The five points on the 20 ft wall are at y = 0, 5, 10, 15 and 20; dropping the ends
        ' leaves 5, 10 and 15, each at x = 0.5 and z = 1.5, rounded to six places.
        Assert.Equal({5.0, 10.0, 15.0}, placed.Select(Function(d) CType(d.Location, LocationPoint).Point).Select(Function(p)
                                                                                                                     Assert.Equal(0.5, p.X, 6)
                                                                                                                     Assert.Equal(1.5, p.Z, 6)
                                                                                                                     Return Math.Round(p.Y, 6)
                                                                                                                 End Function).OrderBy(Function(y) y))
    End Sub

    <Fact>
    Public Sub TheLineRuleWithAFixedDistancePlacesTheDesksAtTheSpacing()
        ' Every 4 ft along the west wall (0,0)-(0,20), its two end points dropped.
        SaveRules(BuiltInCategory.OST_Walls, ElementInserRulesType.ElementsOnLineOffset,
                  New RulesConfigurationItem With {.RuleName = "Desks along the wall", .LayoutRule = LayoutRule.FixedDistance, .LayoutRuleValue = 4})

        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               form.buttonOK.PerformClick()
                           End Sub, {701})

        ' Spacing every 4 ft along 20 ft gives y = 0, 4, 8, 12, 16 and 20; without the ends, 4, 8,
        ' 12 and 16 remain.
        Assert.Equal({4.0, 8.0, 12.0, 16.0}, Desks(document).Select(Function(d) Math.Round(CType(d.Location, LocationPoint).Point.Y, 6)).OrderBy(Function(y) y))
    End Sub

    <Fact>
    Public Sub ADoubleClickOnAChosenComponentOpensItsRuleParametersAndOKBringsAChangedValueBack()
        ' The saved elevation of 1 is what the dialog should first show, as "1".
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.LocationPoint, New RulesConfigurationItem With {.RuleName = "Desk at windows", .Elevation = 1})
        ' columnShown starts True, so only a dialog that hides the RuleParameter column passes.
        Dim shown As Object = Nothing, kept As Object = Nothing, columnShown As Boolean = True

        Run(Sub(form)
                Dim control = form.ControlInsertElements
                AddFirstTypeOf(control, "Furniture")
                ' This answer is registered before the double-click below opens
                ' FormRuleParameters.
                TestModel.Answer("FormRuleParameters",
                    Sub(answered)
                        Dim dialog = CType(answered, FormRuleParameters)
                        Dim row = dialog.dgData.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Name").Value) = "Elevation")
                        shown = row.Cells("Value").Value
                        columnShown = dialog.dgData.Columns("RuleParameter").Visible
                        row.Cells("Value").Value = "2.5"
                        dialog.buttonOK.PerformClick()
                    End Sub)
                ' Leaving the embedded grid keeps its values as the rule's changes, read back from their file.
                GetType(Control).GetMethod("OnValidating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control.userControlRuleParametersData.dgData, {New System.ComponentModel.CancelEventArgs()})
                ' Invoking OnCellDoubleClick on cell (0, 0) opens the dialog for the first
                ' selected component.
                GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control.dataGridViewSelectedComponents, {New DataGridViewCellEventArgs(0, 0)})
                ' Read after the dialog's OK, this value shows whether the change came back into
                ' the embedded grid.
                kept = control.userControlRuleParametersData.dgData.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Name").Value) = "Elevation").Cells("Value").Value
            End Sub)

        TestModel.CheckAnswers()
        Assert.Equal("1", CStr(shown))
        Assert.False(columnShown)
        Assert.Equal("2.5", CStr(kept))
    End Sub

    <Fact>
    Public Sub RadiatorsUnderTheWindowsTakeTheTypeThatCoversTheirRoomsLoad()
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.ElementsUnderWindowPower,
                  New RulesConfigurationItem With {.RuleName = "Radiators by power", .LayoutRuleValue = 2})

        ' R1 under W1 (Office, 2000 W) and R2 under W2 (Meeting, 900 W) are recorded as placed under
        ' their windows; the rule (layout value 2: types at least 0.75 of the window's width) gives
        ' each the narrowest type whose power covers its room's load: 2400 W and 1200 W.
        Dim document = Run(Sub(form)
                               ' The document is taken from the first table row's ElementObject
                               ' value by late binding.
                               Dim d As Document = CType(form.dgElements.DataSource, System.Data.DataTable).Rows(0)("ElementObject").Document
                               Dim records = ZenneNia.Extentions.Calculate.Heating.InsertedRadiatorDataPersistence.Init(d, Nothing, True)
                               ' R1 (1101) is recorded under W1 (1002) and R2 (1102) under W2
                               ' (1004) before the insert runs.
                               records.AddInsertedRadiatorData(d.GetElement(New ElementId(1101)), d.GetElement(New ElementId(1002)))
                               records.AddInsertedRadiatorData(d.GetElement(New ElementId(1102)), d.GetElement(New ElementId(1004)), True)
                               AddFirstTypeOf(form.ControlInsertElements, "Mechanical Equipment")
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               form.buttonOK.PerformClick()
                           End Sub)
        ' Each existing radiator is retyped rather than replaced: 634 for R1 and 633 for R2.
        Assert.Equal(634, document.GetElement(New ElementId(1101)).GetTypeId().IntegerValue)
        Assert.Equal(633, document.GetElement(New ElementId(1102)).GetTypeId().IntegerValue)
    End Sub

    <Fact>
    Public Sub WindowsWithNoRecordedRadiatorGetANewOneOfTheTypeThatCoversTheirRoomsLoad()
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.ElementsUnderWindowPower,
                  New RulesConfigurationItem With {.RuleName = "Radiators by power", .LayoutRuleValue = 2, .Elevation = 0.5})

        ' Nothing is recorded, so a radiator (a level-based family) is placed at each window, on
        ' its wall at the rule's elevation: 2400 W under W1 (Office) and 1200 W under W2 (Meeting).
        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Mechanical Equipment")
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               Assert.Equal("2", form.ControlInsertElements.labelInsertedElements.Text)
                               form.buttonOK.PerformClick()
                           End Sub)
        ' New radiators are those with ids above 1201, keyed by host wall; ToDictionary throws if
        ' two share a wall.
        Dim placed = New FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_MechanicalEquipment).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().Where(Function(r) r.Id.IntegerValue > 1201).ToDictionary(Function(r) r.Host.Id.IntegerValue)
        Assert.Equal(634, placed(701).Symbol.Id.IntegerValue)
        ' The radiator takes the window's x and y, with z set to the rule's elevation of 0.5.
        Assert.True(CType(placed(701).Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(0, 10, 0.5)))
        Assert.Equal(633, placed(703).Symbol.Id.IntegerValue)
        Assert.True(CType(placed(703).Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(30, 5, 0.5)))
    End Sub

    <Fact>
    Public Sub AComponentWithNoRuleForTheListedCategoryIsNotAddedAndTheCodesMessageShows()
        ' The rule is for doors while the table lists windows, so the desk has no rule.
        SaveRules(BuiltInCategory.OST_Doors, ElementInserRulesType.LocationPoint)

        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                               ' No row is added for the desk.
                               Assert.Equal(0, form.ControlInsertElements.dataGridViewSelectedComponents.Rows.Count)
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               form.buttonOK.PerformClick()
                           End Sub)

        ' The two messages must appear in this order: first the no-rules message, then the one
        ' shown when inserting with nothing selected.
        Assert.Equal({Localization.GetString("labeNoRules"), Localization.GetString("messageNoElementsSelected")}, _messages)
        Assert.Empty(Desks(document))
    End Sub

    <Fact>
    Public Sub AComponentWhoseFamilyIsNoLongerLoadedOrARoomWithNoWindowPlacesNothing()
        ' (a) the desk's type is deleted from the model after it was chosen: the row is skipped.
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.LocationPoint)
        Dim document = Run(Sub(form)
                               AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                               Dim d As Document = CType(form.dgElements.DataSource, System.Data.DataTable).Rows(0)("ElementObject").Document
                               ' Deleting the desk's type 622 after it was chosen makes the insert
                               ' skip its row.
                               d.Delete(New ElementId(622))
                               form.ControlInsertElements.buttonInsert2Model.PerformClick()
                               ' There is no OK here, so Run's Finally closes the table.
                               Assert.Equal("0", form.ControlInsertElements.labelInsertedElements.Text)
                           End Sub)
        Assert.Empty(_messages)
        Assert.Empty(Desks(document))

        ' (b) the under-window rule run for a room (no window): nothing is placed, no radiator retyped.
        SaveRules(BuiltInCategory.OST_Rooms, ElementInserRulesType.ElementsUnderWindowPower,
                  New RulesConfigurationItem With {.RuleName = "Radiators by power", .LayoutRuleValue = 2})
        document = Run(Sub(form)
                           AddFirstTypeOf(form.ControlInsertElements, "Mechanical Equipment")
                           form.ControlInsertElements.buttonInsert2Model.PerformClick()
                           Assert.Equal("0", form.ControlInsertElements.labelInsertedElements.Text)
                       End Sub, {801})
        Assert.Empty(_messages)
        ' Both radiators keep type 632, and the count of 2 shows that no new one was placed.
        Assert.Equal({632, 632}, {1101, 1102}.Select(Function(id) document.GetElement(New ElementId(id)).GetTypeId().IntegerValue))
        Assert.Equal(2, New FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_MechanicalEquipment).OfClass(GetType(FamilyInstance)).Count())
    End Sub

    <Fact>
    Public Sub RulesEditedAndSavedInTheRulesFormAreReadBackByTheInsertTab()
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.LocationPoint)
        Dim saved As ZenneNia.Extentions.VB.RulesConfiguration = Nothing
        Dim ruleName As Object = Nothing

        Run(Sub(form)
                TestModel.Answer("ConfigureRulesForm",
                    Sub(rulesForm)
                        Dim grid = CType(rulesForm, ConfigureRulesForm).ucConfigureRules.dgData
                        grid.Rows(0).Cells("RuleName").Value = "Desk by window"
                        ' Only the elevation is compared, to six decimals.
                        grid.Rows(0).Cells("Elevation").Value = 0.75
                        CType(rulesForm, ConfigureRulesForm).buttonSave.PerformClick()
                    End Sub)
                ' This click opens ConfigureRulesForm; the answer above edits the rule and saves
                ' it before the form closes.
                form.ControlInsertElements.buttonConfigureRules.PerformClick()
                ' The file is read back right after the rules form closes, and the insert tab then
                ' picks up the new name.
                saved = ZenneNia.Extentions.VB.RulesConfiguration.Deserialize(ApplicationData.GetFileName("_RulesConfiguration.xml"))
                AddFirstTypeOf(form.ControlInsertElements, "Furniture")
                ruleName = RuleOf(form.ControlInsertElements).RuleName
            End Sub)
        TestModel.CheckAnswers()

        Dim item = saved.Items.Single()
        Assert.Equal("Desk by window", item.RuleName)
        Assert.Equal(0.75, item.Elevation, 6)
        Assert.Equal(ElementInserRulesType.LocationPoint, item.Rule)
        Assert.Equal("Desk by window", ruleName)
    End Sub

    <Fact>
    Public Sub TheRulesFormShowsTheRulesNameAndSavesTheOneChosenFromItsListAndKeepsAnotherLeftWithoutAPick()
        ' The layout rule is saved as FixedNumber so the end can check it survives the rules form
        ' being opened without a pick.
        SaveRules(BuiltInCategory.OST_Windows, ElementInserRulesType.LocationPoint, New RulesConfigurationItem With {.RuleName = "Desk at windows", .LayoutRule = LayoutRule.FixedNumber})
        Dim shown As Object = Nothing, opened As String = Nothing, chosen As Object = Nothing, node As String = Nothing
        Dim saved As ZenneNia.Extentions.VB.RulesConfiguration = Nothing

        Run(Sub(form)
                TestModel.Answer("ConfigureRulesForm",
                    Sub(rulesForm)
                        Dim control = CType(rulesForm, ConfigureRulesForm).ucConfigureRules
                        Dim grid = control.dgData
                        ' F10 switches the grid to edit mode.
                        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New KeyEventArgs(Keys.F10)})
                        ' FormattedValue is the text the cell displays for the saved rule.
                        shown = grid.Rows(0).Cells("Rule").FormattedValue
                        control.tvFilterData.Nodes(0).Expand()
                        node = control.tvFilterData.Nodes(0).Nodes(0).Text
                        ' The layout rule's list is left once by moving on and once with Escape.
                        For Each leave As Action In {Sub() grid.CurrentCell = grid.Rows(0).Cells("RuleName"),
                                                     Sub() GetType(DataGridView).GetMethod("ProcessEscapeKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {Keys.Escape})}
                            grid.CurrentCell = grid.Rows(0).Cells("LayoutRule")
                            grid.BeginEdit(True)
                            leave()
                        Next
                        grid.CurrentCell = grid.Rows(0).Cells("Rule")
                        grid.BeginEdit(True)
                        Dim list = CType(grid.EditingControl, ComboBox)
                        opened = list.Text
                        ' The other of the first two items is picked, so the saved rule must
                        ' change.
                        list.SelectedIndex = If(list.SelectedIndex = 0, 1, 0)
                        chosen = list.SelectedValue
                        ' Moving the current cell commits the combo edit before Save.
                        grid.CurrentCell = grid.Rows(0).Cells("RuleName")
                        CType(rulesForm, ConfigureRulesForm).buttonSave.PerformClick()
                    End Sub)
                form.ControlInsertElements.buttonConfigureRules.PerformClick()
                saved = ZenneNia.Extentions.VB.RulesConfiguration.Deserialize(ApplicationData.GetFileName("_RulesConfiguration.xml"))
            End Sub)
        TestModel.CheckAnswers()

        Assert.Equal("Location point", shown)
        Assert.Equal("Location point", opened)
        Assert.Equal("OST_Windows", node)
        Dim item = saved.Items.Single()
        Assert.Equal(CType(chosen, ElementInserRulesType), item.Rule)
        ' This confirms the rule was actually changed, not just saved unchanged.
        Assert.NotEqual(ElementInserRulesType.LocationPoint, item.Rule)
        Assert.Equal(LayoutRule.FixedNumber, item.LayoutRule)
    End Sub

    <Fact>
    Public Sub HangersWhoseConnectionTypeIsChosenFromTheRuleGridsListAreAttachedToWhatIsAbove()
        ' Five points along each pipe, its two ends dropped; "Vertical" chosen in the rule grid's
        ' list is kept as V, so each hanger is attached to the deck (bottom at z = 13) or, at
        ' x = 10, to the beam (bottom at z = 11.75) above its pipe (z = 10 and 9).
        SaveRules(BuiltInCategory.OST_PipeCurves, ElementInserRulesType.ElementsOnLineOffset,
                  New RulesConfigurationItem With {.RuleName = "Hangers", .LayoutRule = LayoutRule.FixedNumber, .LayoutRuleValue = 5}, HostType.FaceBased)
        Dim kept As Object = Nothing

        Dim document = Run(Sub(form)
                               Dim control = form.ControlInsertElements
                               AddFirstTypeOf(control, "Pipe Accessories")
                               Dim grid = control.userControlRuleParametersData.dgData
                               ' The ConnectionType row's Value cell is found by the row's Name.
                               Dim connectionType = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Name").Value) = "ConnectionType").Cells("Value")
                               grid.CurrentCell = connectionType
                               grid.BeginEdit(True)
                               Dim list = CType(grid.EditingControl, ComboBox)
                               ' FindStringExact returns -1 if "Vertical" is not listed.
                               list.SelectedIndex = list.FindStringExact("Vertical")
                               grid.CurrentCell = grid.Rows(0).Cells("Value")
                               ' The list shows "Vertical", but the cell keeps "V".
                               kept = connectionType.Value
                               ' Leaving the grid keeps its values as the rule's changes.
                               GetType(Control).GetMethod("OnValidating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New System.ComponentModel.CancelEventArgs()})
                               control.buttonInsert2Model.PerformClick()
                               form.buttonOK.PerformClick()
                           End Sub, {5001, 5002}, "hangers-by-rules.xml")

        Assert.Equal("V", CStr(kept))
        Dim hangers = New FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_PipeAccessory).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)()
        ' The three hangers on the pipe at z = 10 sort first: 13 − 10 = 3, and 11.75 − 10 = 1.75
        ' at x = 10; the pipe at z = 9 gives 4 and 2.75.
        Assert.Equal({3.0, 1.75, 3.0, 4.0, 2.75, 4.0}, hangers.OrderBy(Function(h) CType(h.Location, LocationPoint).Point.Y).ThenBy(Function(h) CType(h.Location, LocationPoint).Point.X).Select(Function(h) Math.Round(h.Parameter("Distance To Deck").AsDouble(), 6)))
    End Sub
End Class
