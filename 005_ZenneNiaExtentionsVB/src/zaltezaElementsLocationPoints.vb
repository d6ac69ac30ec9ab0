' Groups elements that have point locations into horizontal lines by Y coordinate so they can be
' read line by line from left to right. The constructor fills a table of Id, x, y and a line
' index. GetRowElements then filters that table by line and sorts it by x. The parameterless
' constructor builds no table.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TelveTor.DebugUtilities
Public Class zaltezaElementsLocationPoints
    Private dtElements As DataTable
    Public Sub New()


    End Sub
    ''' <summary>
    ''' Elements without a LocationPoint are skipped. Tolerance is compared with Y differences in
    ''' the same units as the location points.
    ''' </summary>
    Public Sub New(ByVal oElementDictionary As Dictionary(Of Integer, Element), ByVal tolerance As Double)
        dtElements = New DataTable
        dtElements.Columns.Add("Id", GetType(Integer))
        dtElements.Columns.Add("x", GetType(Double))
        dtElements.Columns.Add("y", GetType(Double))

        dtElements.Columns.Add("LineNo", GetType(Integer))

        Dim p As LocationPoint
        For Each oElement As Element In oElementDictionary.Values
            If Not oElement.Location Is Nothing Then
                If TypeOf (oElement.Location) Is LocationPoint Then
                    p = DirectCast(oElement.Location, LocationPoint)
                    dtElements.Rows.Add(oElement.Id.IntegerValue, p.Point.X, p.Point.Y)

                End If
            End If
        Next

        Dim dvElements As DataView = dtElements.DefaultView
        If dvElements.Count > 0 Then
            ' Lines are numbered from 0, starting at the largest Y.
            dvElements.Sort = "y DESC"
            Dim i As Integer = 0
            Dim RefY As Double = dvElements(0)("y")
            Dim r As DataRowView
            For Each r In dvElements
                If Math.Abs(r("y") - RefY) > tolerance Then
                    i += 1
                    RefY = r("y")
                End If
                r("LineNo") = i
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns the current rows of one line, ordered by x ascending; an index beyond the last line
    ''' gives an empty view.
    ''' </summary>
    Public Function GetRowElements(ByVal index As Integer) As DataView
        Dim dvElements = New DataView(dtElements, "[LineNo]=" & index.ToString, "x", DataViewRowState.CurrentRows)
        Return dvElements
    End Function


End Class
