Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RevitStandIn
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.Start

''' <summary>D3: the quantity legend arrayed from its template row in the active legend view.</summary>
Public Class LegendTests
    Inherits TempSettingsFolderTests

    Public Overrides Sub Dispose()
        Session.SetPickAnswers(New Integer() {})
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub TheTypeRowIsArrayedPerTypeAndTheLegendIsKeptInTheView()
        Dim application = TestModel.Open("legend.xml", 902, 903)
        ' The template row: legend parameter text, type name text, legend component, spacing line.
        Session.SetPickAnswers(New Integer() {1201, 1202, 1203, 1204})
        TestModel.Answer("FormAnalyseQuantity",
            Sub(quantities)
                TestModel.Answer("FormArrayLevelDataTable",
                    Sub(legend)
                        TestModel.Answer("FormArrayLevelDataTable",
                            Sub(again)
                                TestModel.Answer("FormAnalyseQuantity", Sub(shown) TestModel.Find(Of Button)(shown, "buttonOK").PerformClick())
                                TestModel.Find(Of Button)(again, "buttonOK").PerformClick()
                            End Sub)
                        TestModel.Find(Of Button)(legend, "buttonFamilyRight").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(quantities, "buttonUpdateLegend").PerformClick()
            End Sub)

        Dim result = TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(Result.Succeeded, result)
        Dim document = application.ActiveUIDocument.Document
        Dim copy = New FilteredElementCollector(document).OfClass(GetType(TextNote)).Cast(Of TextNote)().Single(Function(n) n.Id.IntegerValue <> 1202)
        Assert.Equal("Windows : 0600 x 0900mm", copy.Text)
        Assert.Equal(5.0, copy.Coord.X, 6)
        Dim component = New FilteredElementCollector(document).OfCategory(BuiltInCategory.OST_LegendComponents).Single(Function(e) e.Id.IntegerValue <> 1203)
        Assert.Equal(613, component.Parameter(BuiltInParameter.LEGEND_COMPONENT).AsElementId().IntegerValue)
        Dim kept = document.GetElement(New ElementId(403)).Parameter("BID_LegendBlock").AsString()
        Assert.Contains("<Family>", kept)
        Assert.Contains(copy.UniqueId, kept)
    End Sub

    <Fact>
    Public Sub ATemplateWithoutTheLegendParameterTextIsRefusedWithTheCodesMessage()
        Dim application = TestModel.Open("legend.xml", 902, 903)
        ' The type name text and the spacing line, but no legend parameter text.
        Session.SetPickAnswers(New Integer() {1202, 1204})
        Dim messages As Integer = 0
        TestModel.Answer("FormAnalyseQuantity",
            Sub(quantities)
                TestModel.Answer("FormArrayLevelDataTable",
                    Sub(legend)
                        TestModel.Answer("MessageBoxForm",
                            Sub(box)
                                messages += 1
                                TestModel.Answer("FormArrayLevelDataTable",
                                    Sub(again)
                                        TestModel.Answer("FormAnalyseQuantity", Sub(shown) TestModel.Find(Of Button)(shown, "buttonOK").PerformClick())
                                        TestModel.Find(Of Button)(again, "buttonOK").PerformClick()
                                    End Sub)
                                box.DialogResult = DialogResult.OK
                            End Sub)
                        TestModel.Find(Of Button)(legend, "buttonFamilyRight").PerformClick()
                    End Sub)
                TestModel.Find(Of Button)(quantities, "buttonUpdateLegend").PerformClick()
            End Sub)

        TestModel.Run(New AnalyzeQuantitiesCommand(), application)

        TestModel.CheckAnswers()
        Assert.Equal(1, messages)
        Dim document = application.ActiveUIDocument.Document
        Assert.Single(New FilteredElementCollector(document).OfClass(GetType(TextNote)))
        Assert.True(String.IsNullOrEmpty(document.GetElement(New ElementId(403)).Parameter("BID_LegendBlock")?.AsString()))
    End Sub
End Class
