Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Global.ZenneNia.Extentions.LevelSectionRowAddition
    ''' <summary>
    ''' Fills the LevelSection grouping column: an element gets one row per level section it
    ''' spans, from the highest level at or below its bottom up to the last level below its top.
    ''' The first section stays on the element's own row; the others are copies of it.
    ''' </summary>
    Public NotInheritable Class LevelSectionRowAddition
        Private Const Tolerance As Double = 0.001

        Public Shared Sub AddLevelSelectionRows(ByVal elements As DataTable, ByVal uiApp As UIApplication)
            If elements Is Nothing OrElse Not elements.Columns.Contains("LevelSection") OrElse Not elements.Columns.Contains("ElementObject") Then Return
            Dim levelsByDocument As New Dictionary(Of Document, List(Of Level))
            For Each row As DataRow In elements.Rows.Cast(Of DataRow)().ToList()
                Dim element = TryCast(row("ElementObject"), Element)
                If element Is Nothing Then Continue For
                Dim levels As List(Of Level) = Nothing
                If Not levelsByDocument.TryGetValue(element.Document, levels) Then
                    levels = New FilteredElementCollector(element.Document).OfClass(GetType(Level)).Cast(Of Level)().OrderBy(Function(l) l.ProjectElevation).ToList()
                    levelsByDocument.Add(element.Document, levels)
                End If
                Dim sections = GetLevelSections(element, levels)
                If sections.Count = 0 Then Continue For
                row("LevelSection") = sections(0).Name
                For i As Integer = 1 To sections.Count - 1
                    Dim copy = elements.NewRow()
                    copy.ItemArray = row.ItemArray
                    copy("LevelSection") = sections(i).Name
                    elements.Rows.Add(copy)
                Next
            Next
        End Sub

        Private Shared Function GetLevelSections(ByVal element As Element, ByVal levels As List(Of Level)) As List(Of Level)
            Dim sections As New List(Of Level)
            Dim box = element.BoundingBox(Nothing)
            If box Is Nothing OrElse levels.Count = 0 Then Return sections
            Dim bottom = levels.LastOrDefault(Function(l) l.ProjectElevation <= box.Min.Z + Tolerance)
            If bottom Is Nothing Then bottom = levels(0)
            sections.Add(bottom)
            sections.AddRange(levels.Where(Function(l) l.ProjectElevation > bottom.ProjectElevation AndAlso l.ProjectElevation < box.Max.Z - Tolerance))
            Return sections
        End Function
    End Class
End Namespace
