Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RevitStandIn
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.Start

''' <summary>The quantity legend arrayed from its template row in the active legend view.</summary>
Public Class LegendTests
    Inherits TempSettingsFolderTests

    ''' <summary>
    ''' Clears any pick answers a test left queued so they cannot feed the next test's picks, then
    ''' lets the base class restore ApplicationData.Folder and delete this test's folder.
    ''' </summary>
    Public Overrides Sub Dispose()
        Session.SetPickAnswers(New Integer() {})
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub TheLegendIsArrayedPerTypeAndGroupingWithItsQuantitiesAndKeptInTheView()
        ' The answers below are nested: each dialog's answer is registered inside the answer of
        ' the dialog that leads to it, just before the click that shows it, so its 50 ms poll is
        ' already running when that dialog comes up modally.
        Dim application = TestModel.Open("legend.xml", 902, 903)
        Dim document = application.ActiveUIDocument.Document
        ' The type template: legend parameter text, type name text, legend component, spacing line.
        Session.SetPickAnswers(New Integer() {1201, 1202, 1203, 1204})
        TestModel.Answer("FormAnalyseQuantity",
            Sub(quantities)
                TestModel.Answer("FormArrayLevelDataTable",
                    Sub(legend)
                        ' Answers the next FormArrayLevelDataTable, the one reached through the
                        ' buttonFamilyRight click further down.
                        TestModel.Answer("FormArrayLevelDataTable",
                            Sub(types)
                                ' The grouping template: legend parameter text, caption text, spacing line.
                                Session.SetPickAnswers(New Integer() {1205, 1206, 1207})
                                TestModel.Answer("FormArrayLevelDataTable",
                                    Sub(grouping)
                                        ' The row of legend parameter texts the two arrays made, with the line that spaces the rows.
                                        Session.SetPickAnswers(New FilteredElementCollector(document).OfClass(GetType(AnnotationSymbol)).Select(Function(e) e.Id.IntegerValue).Concat({1208}))
                                        ' The last array dialog; its OK returns to the quantity
                                        ' dialog, whose answer is queued first so that one is
                                        ' closed with OK too.
                                        TestModel.Answer("FormArrayLevelDataTable",
                                            Sub(done)
                                                TestModel.Answer("FormAnalyseQuantity", Sub(shown) TestModel.Find(Of Button)(shown, "buttonOK").PerformClick())
                                                TestModel.Find(Of Button)(done, "buttonOK").PerformClick()
                                            End Sub)
                                        TestModel.Find(Of Button)(grouping, "buttonQuantityDown").PerformClick()
                                    End Sub)
                                TestModel.Find(Of Button)(types, "buttonGroupingLeft").PerformClick()
                            End Sub)
                        TestModel.Find(Of Button)(legend, "buttonFamilyRight").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(quantities, "buttonUpdateLegend").PerformClick()
            End Sub)

        ' Every dialog above is answered from timer ticks while this call runs.
        Dim result = TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        ' Rethrows the last failure met inside an answer, such as a missing control or a failed
        ' assertion, so it fails the test instead of being lost in a timer tick.
        TestModel.CheckAnswers()
        Assert.Equal(Result.Succeeded, result)
        ' Each type and each grouping field is named once, the templates included, left to right.
        Dim captions = New FilteredElementCollector(document).OfClass(GetType(TextNote)).Cast(Of TextNote)().OrderBy(Function(n) n.Coord.X).ToList()
        ' Ordered by X, the three grouping field captions come first and the two window type names
        ' after, five notes in all, templates included.
        Assert.Equal({"Level", "Department", "Room name", "Windows : 0600 x 0900mm", "Windows : 1200 x 1500mm"}, captions.Select(Function(n) n.Text))
        Dim components = New FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_LegendComponents).OrderBy(Function(e) CType(e.Location, LocationPoint).Point.X)
        ' Ordered by X, the leftmost legend component refers to element 613 and the next to 612.
        Assert.Equal({613, 612}, components.Select(Function(e) e.Parameter(BuiltInParameter.LEGEND_COMPONENT).AsElementId().IntegerValue))
        ' The quantities: the level's row, its subtotal and the total, each with one window of each type.
        Dim texts = New FilteredElementCollector(document).OfClass(GetType(AnnotationSymbol)).Select(Function(e) New With {.Point = CType(e.Location, LocationPoint).Point, .Text = e.Parameter("Text").AsString()}).ToList()
        ' Picks the texts whose Y is within 0.001 of the given one, left to right; row(0) is the
        ' level row, row(-3) its subtotal and row(-8) the total, each five texts wide.
        Dim row = Function(y As Double) texts.Where(Function(t) Math.Abs(t.Point.Y - y) < 0.001).OrderBy(Function(t) t.Point.X).Select(Function(t) t.Text)
        Assert.Equal({"Level 1", "", "", "1", "1"}, row(0))
        Assert.Equal({"Subtotal", "", "", "1", "1"}, row(-3))
        Assert.Equal({"Total", "", "", "1", "1"}, row(-8))
        ' Counts every annotation symbol in the document, not only the three rows checked above.
        Assert.Equal(55, texts.Count)
        ' The legend is read back from element 403's BID_LegendBlock text, which must name the
        ' <Family> part and the UniqueId of the rightmost caption.
        Dim kept = document.GetElement(New ElementId(403)).Parameter("BID_LegendBlock").AsString()
        Assert.Contains("<Family>", kept)
        Assert.Contains(captions.Last().UniqueId, kept)
    End Sub

    <Fact>
    Public Sub ATemplateWithoutTheLegendParameterTextIsRefusedWithTheCodesMessage()
        ' Same sample and selection as the test above, so only the missing template text differs.
        Dim application = TestModel.Open("legend.xml", 902, 903)
        ' The type name text and the spacing line, but no legend parameter text.
        Session.SetPickAnswers(New Integer() {1202, 1204})
        ' Incremented inside the message box's answer; exactly one box must appear.
        Dim messages As Integer = 0
        TestModel.Answer("FormAnalyseQuantity",
            Sub(quantities)
                TestModel.Answer("FormArrayLevelDataTable",
                    Sub(legend)
                        ' Registered inside the legend dialog's answer, before the
                        ' buttonFamilyRight click that is expected to show this box.
                        TestModel.Answer("MessageBoxForm",
                            Sub(box)
                                messages += 1
                                ' Queued before the box is closed, so it is polling when the array
                                ' dialog shows again after the refusal.
                                TestModel.Answer("FormArrayLevelDataTable",
                                    Sub(again)
                                        TestModel.Answer("FormAnalyseQuantity", Sub(shown) TestModel.Find(Of Button)(shown, "buttonOK").PerformClick())
                                        TestModel.Find(Of Button)(again, "buttonOK").PerformClick()
                                    End Sub)
                                ' Setting DialogResult on a modal form closes it and returns OK to
                                ' the code that showed it.
                                box.DialogResult = DialogResult.OK
                            End Sub)
                        TestModel.Find(Of Button)(legend, "buttonFamilyRight").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(quantities, "buttonUpdateLegend").PerformClick()
            End Sub)

        ' The command's result is not checked here; the message count, captions and kept legend
        ' carry the test.
        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(1, messages)
        Dim document = application.ActiveUIDocument.Document
        ' Two TextNotes remain, against five after a successful array, so no captions were added.
        Assert.Equal(2, New FilteredElementCollector(document).OfClass(GetType(TextNote)).Count())
        ' The null-conditional makes a missing BID_LegendBlock parameter count as empty too, so no
        ' legend is kept either way.
        Assert.True(String.IsNullOrEmpty(document.GetElement(New ElementId(403)).Parameter("BID_LegendBlock")?.AsString()))
    End Sub
End Class
