' Reapplies the saved rowFilter to the Elements view after passing it through
' MyDataSet.RemoveMissingColumnsFromFilterCaseSensitive. If that fails the filter is cleared, and
' an empty rowFilter leaves the view untouched.
Imports Autodesk.Revit.DB
Imports TelveTor.ElementUtils

Namespace InsertElements
Partial Public Class InsertElements
    Private Sub SetRowFilter()


        Try
            If Not String.IsNullOrEmpty(rowFilter) Then
                Try
                    _dsData.Tables("Elements").DefaultView.RowFilter = MyDataSet.RemoveMissingColumnsFromFilterCaseSensitive(rowFilter, _dsData.Tables("Elements"))
                Catch ex As Exception
                    _dsData.Tables("Elements").DefaultView.RowFilter = ""
                End Try

            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
End Namespace
