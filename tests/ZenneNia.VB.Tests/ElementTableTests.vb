Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.Start

''' <summary>The selected elements' category in the grouped element table, edited in place.</summary>
Public Class ElementTableTests
    Inherits TempSettingsFolderTests

    ''' <summary>
    ''' Opening house.xml with 901 selected seeds the table with that one element, which is why rows
    ''' is expected to be 1; the door read back at the end is the same id.
    ''' </summary>
    <Fact>
    Public Sub AnEditedCellIsWrittenToTheElementAndKeptOnOK()
        Dim application = TestModel.Open("house.xml", 901)
        ' Starting at -1 means that if the answer never runs, the check on the row count fails
        ' instead of passing by chance.
        Dim rows As Integer = -1
        TestModel.Answer("FormElementsBidInsert",
            Sub(form)
                ' Controls are found by their Name inside the answered form, so the grid and
                ' buttons must keep the names used here.
                Dim grid = TestModel.Find(Of DataGridView)(form, "dgElements")
                rows = grid.Rows.Count
                ' The edited cell is made current first, so the value goes in through the grid's
                ' current cell as a user's typing would.
                grid.CurrentCell = grid.Rows(0).Cells("Mark")
                grid.CurrentCell.Value = "D-7"
                ' OK ends the command with Succeeded; Cancel would give Cancelled, as the other
                ' tests show.
                TestModel.Find(Of Button)(form, "buttonOK").PerformClick()
            End Sub)

        Dim result = TestModel.Run(New InsertElementsCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(Result.Succeeded, result)
        Assert.Equal(1, rows)
        ' Reading 901 back from the document shows the new mark reached the element itself, not
        ' only the grid cell.
        Dim door = application.ActiveUIDocument.Document.GetElement(New ElementId(901))
        Assert.Equal("D-7", door.Parameter(BuiltInParameter.ALL_MODEL_MARK).AsString())
    End Sub

    <Fact>
    Public Sub AnotherCategoryChosenInTheTableListsAllItsElements()
        Dim application = TestModel.Open("house.xml", 901)
        ' The counts start at -1 so that an answer which never runs fails the assertions.
        Dim doors As Integer = -1
        Dim walls As Integer = -1
        Dim marks As New List(Of Object)
        TestModel.Answer("FormElementsBidInsert",
            Sub(table)
                doors = TestModel.Find(Of DataGridView)(table, "dgElements").Rows.Count
                ' Both inner answers are registered inside the first one, before
                ' buttonSelectCategory is clicked, so they are waiting when the categories dialog
                ' and then the reopened table show.
                TestModel.Answer("ModifyElementsCategories",
                    Sub(categories)
                        Dim list = categories.Controls.OfType(Of CheckedListBox)().Single()
                        ' The Walls item is found by its text; if it were missing, FindIndex would
                        ' give -1 and SetItemChecked would throw.
                        list.SetItemChecked(list.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString() = "Walls"), True)
                        TestModel.Find(Of Button)(categories, "buttonOK").PerformClick()
                    End Sub)
                TestModel.Answer("FormElementsBidInsert",
                    Sub(again)
                        Dim grid = TestModel.Find(Of DataGridView)(again, "dgElements")
                        walls = grid.Rows.Count
                        ' The marks are sorted so the comparison does not depend on the grid's row
                        ' order.
                        marks = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("Mark").Value).OrderBy(Function(m) m).ToList()
                        ' Cancelling the reopened table ends the command, hence Result.Cancelled
                        ' below.
                        TestModel.Find(Of Button)(again, "buttonCancel").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(table, "buttonSelectCategory").PerformClick()
            End Sub)

        Dim result = TestModel.Run(New InsertElementsCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(Result.Cancelled, result)
        Assert.Equal(1, doors)
        Assert.Equal(4, walls)
        ' The walls' table is seeded with a placed wall, not the wall type, so it has their marks.
        Assert.Equal(New Object() {"W-01", "W-02", "W-03", "W-04"}, marks)
    End Sub

    <Fact>
    Public Sub AParameterAddedInSelectParametersBecomesAColumnOfTheTable()
        Dim application = TestModel.Open("house.xml", 901)
        ' groupShown starts True and becomes False only if both parameter grids hide the
        ' ParameterGroup column, so an answer that never runs fails the check.
        Dim sillHeight As Boolean = False
        Dim groupShown As Boolean = True
        TestModel.Answer("FormElementsBidInsert",
            Sub(table)
                TestModel.Answer("FormElementParameters",
                    Sub(parameters)
                        Dim available = TestModel.Find(Of DataGridView)(parameters, "dgAvailableParameters")
                        groupShown = available.Columns("ParameterGroup").Visible OrElse TestModel.Find(Of DataGridView)(parameters, "dgSelectedParameters").Columns("ParameterGroup").Visible
                        ' The selection is cleared first, so buttonAddPlus1 adds only Sill Height;
                        ' Single throws unless exactly one row has that name.
                        available.ClearSelection()
                        available.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Name").Value) = "Sill Height").Selected = True
                        TestModel.Find(Of Button)(parameters, "buttonAddPlus1").PerformClick()
                        ' The reopened table is registered before OK, because OK on the parameters
                        ' form is what brings the table back with the new column.
                        TestModel.Answer("FormElementsBidInsert",
                            Sub(again)
                                sillHeight = TestModel.Find(Of DataGridView)(again, "dgElements").Columns.Contains("Sill Height")
                                TestModel.Find(Of Button)(again, "buttonCancel").PerformClick()
                            End Sub)
                        TestModel.Find(Of Button)(parameters, "buttonOK").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(table, "buttonSelectParameters").PerformClick()
            End Sub)

        Dim result = TestModel.Run(New InsertElementsCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(Result.Cancelled, result)
        Assert.True(sillHeight)
        Assert.False(groupShown)
    End Sub

    <Fact>
    Public Sub ACategoryWithoutPlacedElementsEndsWithTheCodesMessageAndNoProgressWindow()
        ' insert.xml's furniture type has no instances.
        Dim application = TestModel.Open("insert.xml", 622)
        Dim messages As Integer = 0
        TestModel.Answer("MessageBoxForm",
            Sub(box)
                ' Setting DialogResult on a modally shown form closes it, so each message box is
                ' answered and counted once; exactly one is expected.
                messages += 1
                box.DialogResult = DialogResult.OK
            End Sub)

        Dim result = TestModel.Run(New InsertElementsCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(Result.Cancelled, result)
        Assert.Equal(1, messages)
        Assert.False(Tallenex.Gui.Forms.Progress.IsShown)
    End Sub

    <Fact>
    Public Sub TheTableComesBackAtItsKeptPlaceAndSize()
        Dim kept As New System.Drawing.Rectangle(40, 30, 1000, 520)
        Dim shown As System.Drawing.Rectangle
        ' This first answer only sets the bounds, and closing the table should keep them in the
        ' settings file.
        TestModel.Answer("FormElementsBidInsert", Sub(table) table.Bounds = kept)
        TestModel.Run(New InsertElementsCommand(), TestModel.Open("house.xml", 901))
        ' This answer is registered after the first run, so only the second run's table is
        ' measured.
        TestModel.Answer("FormElementsBidInsert", Sub(table) shown = table.Bounds)

        TestModel.Run(New InsertElementsCommand(), TestModel.Open("house.xml", 901))

        TestModel.CheckAnswers()
        Assert.Equal(kept, shown)
        ' The kept bounds are stored in FormSettingsManagerVB.xml in the temporary folder, under
        ' the form's name.
        Assert.Contains("FormElementsBidInsert", File.ReadAllText(Path.Combine(folder, "FormSettingsManagerVB.xml")))
    End Sub

    <Fact>
    Public Sub TheSectionBoxOfTheActive3DViewFollowsTheChosenGroup()
        ' The house with its 3D view active: the box spans the chosen rows' level up to the next one.
        Dim model = Path.Combine(folder, "house-3d.xml")
        ' The folder must exist before the rewritten model is written into it.
        Directory.CreateDirectory(folder)
        ' The copy differs from house.xml only in its active view, 402 instead of 401, so the 3D
        ' view is active.
        File.WriteAllText(model, File.ReadAllText(TestModel.Sample("house.xml")).Replace("ActiveViewId=""401""", "ActiveViewId=""402"""))
        ' The application is built directly because the model is opened from this path; 701 and
        ' 702 are the selected rows.
        Dim application = RevitStandIn.Session.CreateApplication()
        application.OpenAndActivateDocument(model).Selection.SetElementIds(New List(Of ElementId) From {New ElementId(701), New ElementId(702)})
        Dim view = CType(application.ActiveUIDocument.Document.GetElement(New ElementId(402)), View3D)
        Dim before = view.GetSectionBox()
        Dim during As BoundingBoxXYZ = Nothing
        TestModel.Answer("FormElementsBidInsert",
            Sub(table)
                ' The dynamic section box is switched on before the level node is picked, so the
                ' pick moves the box.
                TestModel.Find(Of CheckBox)(table, "checkBoxDynamicSectionBox").Checked = True
                Dim tree = TestModel.Find(Of TreeView)(table, "tvFilterData")
                tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Level 1")
                ' The box is read while the table is still open, because the last assertion shows
                ' it is put back afterwards.
                during = view.GetSectionBox()
            End Sub)

        TestModel.Run(New InsertElementsCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(-2.0, during.Min.Z, 6)
        Assert.Equal(9.8425196850393704 - 2, during.Max.Z, 6)
        ' After the command the box's top is back to its earlier value.
        Assert.Equal(before.Max.Z, view.GetSectionBox().Max.Z, 6)
    End Sub

    <Fact>
    Public Sub GroupFiltersDifferByCategoryKeepItWhenClonedAndHashAlikeWhenEqual()
        Dim doors As New ZenneNia.Extentions.VB.ElementFilterInfo With {.CategoryId = -2000023, .Level = "Level 1"}
        Dim walls As New ZenneNia.Extentions.VB.ElementFilterInfo With {.CategoryId = -2000011, .Level = "Level 1"}
        ' This filter differs from doors only in having a Mark set to String.Empty.
        Dim unset As New ZenneNia.Extentions.VB.ElementFilterInfo With {.CategoryId = -2000023, .Level = "Level 1", .Mark = String.Empty}

        Assert.NotEqual(doors, walls)
        Assert.Equal(-2000023, doors.Clone().CategoryId)
        ' Equality is required to treat that empty Mark like an unset one, and the hash codes must
        ' then agree as well, as Equals and GetHashCode must.
        Assert.Equal(doors, unset)
        Assert.Equal(doors.GetHashCode(), unset.GetHashCode())
    End Sub
End Class
