Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.Start

''' <summary>The family types of the selected elements' categories counted per grouping.</summary>
Public Class QuantityTests
    Inherits TempSettingsFolderTests

    <Fact>
    Public Sub EachTypeOfTheSelectedCategoriesIsCountedPerLevel()
        ' Opens house.xml with elements 901 and 701 selected; the counts come from the first row
        ' of dgData.
        Dim application = TestModel.Open("house.xml", 901, 701)
        Dim counts As New Dictionary(Of String, Object)
        TestModel.Answer("FormAnalyseQuantity",
            Sub(form)
                Dim grid = TestModel.Find(Of DataGridView)(form, "dgData")
                Dim row = grid.Rows(0)
                For Each column As DataGridViewColumn In grid.Columns
                    ' Maps each column name to the first row's cell, so a category's column is
                    ' found below by its name's prefix.
                    counts(column.Name) = row.Cells(column.Index).Value
                Next
                ' Closing ends the modal dialog and lets the command return; the answer's Finally
                ' closes it only if it is still visible.
                form.Close()
            End Sub)

        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        ' The first column filled holds the row's grouping value, here the level.
        Assert.Equal("Level 1", counts.Values.First())
        ' Single requires exactly one column per category prefix: one door and four walls are
        ' counted on Level 1.
        Assert.Equal(1, counts.Single(Function(c) c.Key.StartsWith("Doors")).Value)
        Assert.Equal(4, counts.Single(Function(c) c.Key.StartsWith("Walls")).Value)
    End Sub

    <Fact>
    Public Sub AWallWhoseMarkIsEmptyTextIsCountedUnderTheEmptyGroup()
        ' Grouped by Mark: the selected wall 703's mark is cleared to an empty text, which groups
        ' like no mark.
        Dim application = TestModel.Open("house.xml", 703)
        Dim document = application.ActiveUIDocument.Document
        ' The mark is cleared in its own committed transaction before the command runs, since
        ' Revit changes a parameter only inside a transaction.
        Using clear As New Transaction(document, "Clear mark")
            clear.Start()
            document.GetElement(New ElementId(703)).Parameter(BuiltInParameter.ALL_MODEL_MARK).Set("")
            clear.Commit()
        End Using
        ' Saved before the command runs; the base class has pointed ApplicationData.Folder at this
        ' test's own folder.
        Dim grouping As New ZenneNia.Extentions.VB.PelreLiaSerialization.zaltezaChoosedCategories
        grouping.AddGroupingField("Mark")
        grouping.Serialize()
        Dim walls As New Dictionary(Of String, Object)
        TestModel.Answer("FormAnalyseQuantity",
            Sub(form)
                Dim grid = TestModel.Find(Of DataGridView)(form, "dgData")
                Dim column = grid.Columns.Cast(Of DataGridViewColumn)().Single(Function(c) c.Name.StartsWith("Walls"))
                For Each row As DataGridViewRow In grid.Rows
                    ' Convert.ToString turns both Nothing and an empty text into "", so the wall
                    ' without a mark lands under the key "" either way; a later row with the same
                    ' key overwrites an earlier one.
                    walls(Convert.ToString(row.Cells(0).Value)) = row.Cells(column.Index).Value
                Next
                form.Close()
            End Sub)

        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        ' Its row is the one of walls without a mark, whose group shows no value.
        Assert.Equal(1, walls(""))
    End Sub

    <Fact>
    Public Sub WithNoSavedGroupingTheGroupingChosenFirstCountsTheSelection()
        Dim application = TestModel.Open("house.xml", 901, 701)
        ' Saves a freshly built zaltezaChoosedCategories with no grouping field added, so the
        ' filter dialog is expected before any counting.
        Call New ZenneNia.Extentions.VB.PelreLiaSerialization.zaltezaChoosedCategories().Serialize()
        TestModel.Answer("FormConfgirueFilter",
            Sub(form)
                ' Items("Level") looks the item up by its key; checking it chooses Level before
                ' OK.
                TestModel.Find(Of ListView)(form, "filterLevelList").Items("Level").Checked = True
                TestModel.Find(Of Button)(form, "buttonOK").PerformClick()
            End Sub)
        Dim levels As New List(Of Object)
        TestModel.Answer("FormAnalyseQuantity",
            Sub(form)
                ' Only the first cell of each row is kept, the grouping value.
                levels = TestModel.Find(Of DataGridView)(form, "dgData").Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value).ToList()
                form.Close()
            End Sub)

        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        ' One row, Level 1, holds the whole selection.
        Assert.Equal({"Level 1"}, levels)
    End Sub

    <Fact>
    Public Sub ATreeNodeChosenKeepsTheCountColumnsOfItsRowsShown()
        Dim application = TestModel.Open("house.xml", 901, 701)
        Dim shown As New List(Of String)
        TestModel.Answer("FormAnalyseQuantity",
            Sub(form)
                Dim tree = TestModel.Find(Of TreeView)(form, "tvFilterData")
                ' The node named Level 1 is taken from under the first root node; the visible
                ' columns are read only after it is selected.
                tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Level 1")
                shown = TestModel.Find(Of DataGridView)(form, "dgData").Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Select(Function(c) c.Name).ToList()
                form.Close()
            End Sub)

        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        ' Both selected categories' count columns must stay visible once the node is chosen.
        Assert.Contains(shown, Function(c) c.StartsWith("Doors"))
        Assert.Contains(shown, Function(c) c.StartsWith("Walls"))
    End Sub

    <Fact>
    Public Sub ATypeWithoutInstancesAloneEndsWithTheCodesMessage()
        ' insert.xml's furniture type has no instances.
        Dim application = TestModel.Open("insert.xml", 622)
        ' The command is expected to end after one message box, with no other dialog answered.
        Dim messages As Integer = 0
        TestModel.Answer("MessageBoxForm",
            Sub(box)
                messages += 1
                ' Setting DialogResult closes the modal box with OK.
                box.DialogResult = DialogResult.OK
            End Sub)

        Dim result = TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        ' Cancelled, not Failed, with exactly one message shown.
        Assert.Equal(Result.Cancelled, result)
        Assert.Equal(1, messages)
    End Sub
End Class
